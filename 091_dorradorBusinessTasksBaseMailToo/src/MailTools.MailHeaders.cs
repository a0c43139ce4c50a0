/*
 * Builds the XML value blocks that a mail editing or viewing form reads, and the bodies used when
 * viewing, resending, answering or forwarding a mail. gbGetContentBody extracts the HTML and plain
 * bodies. gbGetAnswer wraps a quoted mail for a reply. The three header builders write one element
 * per header field inside a VALUES root and render every address through sGetAddressInfo into HTML
 * spans with a context-menu button. Recipient lists are joined with "; " for display and with
 * "$;$" between raw sAddress values for the hidden fields. Each header builder can write a new
 * tdMailInfos record ID into the EMail passed in, so callers see the changed object.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using System;
using System.Runtime.CompilerServices;
using PublicEnums = dorrador.Sys.Data.PublicEnums;


namespace dorrador.BusinessTasks.Base.MailTools
{
	public partial class MailTools
	{

		/// <summary>
		/// Fills both body strings from the mail and returns true, or returns false for a null mail
		/// with the ref values untouched. bHTMLDefault is only ever raised here, never cleared, so
		/// the caller's starting value decides the outcome when the mail has no HTML part.
		/// </summary>
		public static bool gbGetContentBody(dorrador.Sys.Email.EMail oMail, ref string sMailHTML, ref string sMailText, ref bool bHTMLDefault, bool bReplaceTextURLs)
		{

			if (oMail == null)
				return false;

			sMailHTML = oMail.sContentBody("text/html");
			// The inserted spaces break the CSS property name, so a browser rendering the body
			// ignores any fixed table layout in it.
			sMailHTML = StringFunctions.Replace(sMailHTML, "TABLE-LAYOUT: fixed", "TABLE - LAYOUT: fixed",true);
			if(sMailHTML.bIsNotNullOrEmpty())
				bHTMLDefault = true;
			
			sMailText = oMail.sContentBody("text/plain");
			// With `&` both operands are evaluated. A missing plain part is derived from the HTML.
			// Otherwise the plain text is XML-encoded, including the empty text of a mail that has
			// neither part.
			if (sMailText.bIsNullOrEmpty() & bHTMLDefault)
			{
				sMailText = gsConvertMailText(sMailHTML, false);
			}
			else
			{
				// Falls TextBody enthalten ist, so behalten trotzdem die HTML als default behalten
				sMailText = XmlFunctions.gsXMLEncode(sMailText);
			}
							
			// For plain-only mail the HTML view is the encoded text with URLs converted. The
			// one-argument overload passes true.
			if (!bHTMLDefault)
			{
				sMailHTML = sMailText;
				sMailHTML = gsGetURLReplace(sMailHTML);
			}

			// Für MailView die URLs in einen Link konvertieren
			// Für den Mailversand werden die Text-URLs nicht konvertiert
			if (bReplaceTextURLs)
				sMailText = gsGetURLReplace(sMailText,bHTMLDefault);
			return true;

		}

		/// <summary>
		/// Returns true as soon as one of three lookups finds a row that refers to the mail ID.
		/// Later lookups are skipped once one matches.
		/// </summary>
		public static bool gbHasReferences(ClientInfo oClientInfo, int lMailID)
		{
			bool bHasRef = DataMethods.gbDBExists(oClientInfo, "ContactID", "tdSalesContacts", "ReferenceType='EMail' AND ReferenceID=" + lMailID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (bHasRef)
				return bHasRef;
			// Support case positions are checked twice, once as the received mail (MailID) and
			// once as the sent mail (SendMailID).
			bHasRef = DataMethods.gbDBExists(oClientInfo, "PosID", "tdSupportCasePos", "MailID=" + lMailID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (bHasRef)
				return bHasRef;
			bHasRef = DataMethods.gbDBExists(oClientInfo, "PosID", "tdSupportCasePos", "SendMailID=" + lMailID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (bHasRef)
				return bHasRef;
		
			// Reached only when all three lookups failed, so this is false.
			return bHasRef;
		}


		/// <summary>
		/// Returns the header of an existing or new mail as an XML string whose element names all
		/// end in sPrintPrefix. With bWriteMail the visible To, CC and BCC elements stay empty, and
		/// the addresses travel only in the _Info and Hidden elements.
		/// </summary>
		public static string gsGetMailHeaderValues(ClientInfo oClientInfo, EMail oMail, string sPrintPrefix, bool bWriteMail)
		{
			// A zero ID marks a new mail. It gets a fresh record ID, normal priority, the user's
			// DefaultMailPermission setting and a default sender. These are written into oMail, so
			// a second call no longer takes this branch.
			if (oMail.lMailID == 0)
			{
				oMail.lMailID = RecordID.glGetNextRecordID(oClientInfo, "tdMailInfos");

				//Priorität bei neuen Mails initialisieren
				// Bugfix Absenderpriorität bei neuen Mails: Normal
				oMail.lPriority = dorrador.Sys.Email.wfEnumImportance.wfMailNormalPriority;

				//Absender bei neuen Mails initialisieren
				oMail.lMailPermission = (wfEnumMailPermission)DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='DefaultMailPermission' and UserID=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				// Must run before the From elements below, which read oFrom.
				oMail.oFrom.SetDefaultFrom(oClientInfo, oClientInfo.oClientProperties.sCurrentUser);
			}

			// With prefix "_P" the ID is written as <MailID_P>42</MailID_P>. With an empty prefix
			// the names are plain.
			string sMailHeaderValues = "<VALUES>";
			sMailHeaderValues += "<MailID" + sPrintPrefix + ">";
			sMailHeaderValues += oMail.lMailID;
			sMailHeaderValues += "</MailID" + sPrintPrefix + ">";

			//Absenderadresse mit Namen zur Anzeige im Editfeld
			//bugfix: Absender den Mailadressen wie bei allen anderen Adressfeldern anzeigen
			sMailHeaderValues += "<From" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(oMail.oFrom.sAddress);
			sMailHeaderValues += "</From" + sPrintPrefix + ">";
			sMailHeaderValues += "<FromRead" + sPrintPrefix + ">";
			if (oMail.oFrom.sEMail != oMail.oFrom.sEMailAlias && oMail.oFrom.sEMailAlias.bIsNotNullOrEmpty())
				sMailHeaderValues += XmlFunctions.gsXMLEncode(oMail.oFrom.sEMailAlias + " [" + oMail.oFrom.sEMail + "]");
			else
				sMailHeaderValues += XmlFunctions.gsXMLEncode(oMail.oFrom.sEMail);
			sMailHeaderValues += "</FromRead" + sPrintPrefix + ">";
			
			// evtl. angehängte Adresse (wegen PIM)
			sMailHeaderValues += "<FromAdd" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(oMail.sFromAdd);
			sMailHeaderValues += "</FromAdd" + sPrintPrefix + ">";

			

			//von-Adresse mit Info
			sMailHeaderValues += "<From_Info" + sPrintPrefix + ">";
			// Type 0 marks the sender in the onclick call of the lookup button. Recipients use 1
			// to 3 below.
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sGetAddressInfo(oClientInfo, oMail.oFrom, bWriteMail, 0, true));
			sMailHeaderValues += "</From_Info" + sPrintPrefix + ">";
			sMailHeaderValues += "<MailDate" + sPrintPrefix + ">";
			// The dates are appended through their default string conversion, with no explicit
			// format.
			sMailHeaderValues += oMail.dtDate;
			sMailHeaderValues += "</MailDate" + sPrintPrefix + ">";
			sMailHeaderValues += "<ReceivedDate" + sPrintPrefix + ">";
			sMailHeaderValues += oMail.dtReceivedDate;
			sMailHeaderValues += "</ReceivedDate" + sPrintPrefix + ">";
			sMailHeaderValues += "<Priority" + sPrintPrefix + ">";
			sMailHeaderValues += ((int)oMail.lPriority).ToString();
			sMailHeaderValues += "</Priority" + sPrintPrefix + ">";
			sMailHeaderValues += "<PriorityDesc" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(oMail.sPriority);
			sMailHeaderValues += "</PriorityDesc" + sPrintPrefix + ">";

			sMailHeaderValues += "<MailPermission" + sPrintPrefix + ">";
			sMailHeaderValues += ((int)oMail.lMailPermission).ToString();
			sMailHeaderValues += "</MailPermission" + sPrintPrefix + ">";
			sMailHeaderValues += "<MailPermissionDesc" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(oMail.sMailPermission);
			sMailHeaderValues += "</MailPermissionDesc" + sPrintPrefix + ">";

			int lTmpFolderID;
			// A mail without a folder is looked up in the current user's outgoing folder for the
			// sender address. The folder decides whether a MailCertificates element is written.
			if (oMail.lFolderID == 0)
			{
				string euser = null;
				string eoutboxuser = oClientInfo.oClientProperties.sCurrentUser;
				// The arguments are passed by ref, so the lookup may change oMail.oFrom.sEMail and
				// the local user strings.
				lTmpFolderID = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref eoutboxuser, ref oMail.oFrom.sEMail, ref euser);
			}
			else
			{
				lTmpFolderID = oMail.lFolderID;
			}

			int lSignCertsProp = FolderFunctions.glGetMailFolderProperty(oClientInfo, lTmpFolderID, "MailCertificates"); // PKI
			// The element is omitted completely when the property is zero or negative.
			if (lSignCertsProp > 0) // PKI
			{
				sMailHeaderValues += "<MailCertificates" + sPrintPrefix + ">";
				sMailHeaderValues += lSignCertsProp.ToString();
				sMailHeaderValues += "</MailCertificates" + sPrintPrefix + ">";
			}

			sMailHeaderValues += "<To" + sPrintPrefix + ">";
			string sTo = "";
			string sHiddenTo = "";
			string sToAddInfo = "";

			// The three lists grow together, and only sTo decides whether a separator comes first.
			// Example: recipients a and b give sTo "a; b" and sHiddenTo "a$;$b", using each
			// sAddress.
			foreach (EMailAddress a in oMail.colTo)
			{
				if (sTo.bIsNotNullOrEmpty())
				{
					sTo += "; ";
					sHiddenTo += "$;$";
					sToAddInfo += "; ";
				}
				// Unlike FromRead, no space comes before the bracket, and an empty alias that
				// differs from the address still gives "[address]".
				if (a.sEMail != a.sEMailAlias)
					sTo += (a.sEMailAlias + "[" + a.sEMail + "]");
				else
					sTo += a.sEMail;
				// Type 1 marks To recipients in the button's onclick call.
				sToAddInfo += sGetAddressInfo(oClientInfo, a, bWriteMail, 1, true);
				sHiddenTo += a.sAddress;
			}
			// When writing, the editor fills the visible field itself, so only the viewing form
			// gets the plain list here.
			if (!bWriteMail)
			{
				sMailHeaderValues += XmlFunctions.gsXMLEncode(sTo) ;
			}

			sMailHeaderValues += "</To" + sPrintPrefix + ">";
			sMailHeaderValues += "<To_Info" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sToAddInfo);
			sMailHeaderValues += "</To_Info" + sPrintPrefix + ">";
			sMailHeaderValues += "<HiddenTo" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sHiddenTo);
			sMailHeaderValues += "</HiddenTo" + sPrintPrefix + ">";

			sMailHeaderValues += "<CC" + sPrintPrefix + ">";
			sTo = "";
			sHiddenTo = "";
			sToAddInfo = "";
			// Same joining as for To, with type 2 for CC recipients.
			foreach (EMailAddress a in oMail.colCC)
			{
				if (sTo.bIsNotNullOrEmpty())
				{
					sTo += "; ";
					sHiddenTo += "$;$";
					sToAddInfo += "; ";
				}
				if (a.sEMail != a.sEMailAlias)
					sTo += (a.sEMailAlias + "[" + a.sEMail + "]");
				else
					sTo += a.sEMail;
				sToAddInfo += sGetAddressInfo(oClientInfo, a, bWriteMail, 2, true);
				sHiddenTo += a.sAddress;
			}
			if (!bWriteMail)
			{
				sMailHeaderValues += XmlFunctions.gsXMLEncode(sTo);
			}
			sMailHeaderValues += "</CC" + sPrintPrefix + ">";
			sMailHeaderValues += "<CC_Info" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sToAddInfo);
			sMailHeaderValues += "</CC_Info" + sPrintPrefix + ">";
			sMailHeaderValues += "<HiddenCC" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sHiddenTo);
			sMailHeaderValues += "</HiddenCC" + sPrintPrefix + ">";

			sMailHeaderValues += "<BCC" + sPrintPrefix + ">";
			sTo = "";
			sHiddenTo = "";
			sToAddInfo = "";
			// Same joining again, with type 3 for BCC recipients.
			foreach (EMailAddress a in oMail.colBCC)
			{
				if (sTo.bIsNotNullOrEmpty())
				{
					sTo += "; ";
					sHiddenTo += "$;$";
					sToAddInfo += "; ";
				}
				if (a.sEMail != a.sEMailAlias)
					sTo += (a.sEMailAlias + "[" + a.sEMail + "]");
				else
					sTo += a.sEMail;
				sToAddInfo += sGetAddressInfo(oClientInfo, a, bWriteMail, 3, true);
				sHiddenTo += a.sAddress;
			}
			if (!bWriteMail)
			{
				sMailHeaderValues += XmlFunctions.gsXMLEncode(sTo);
			}
			sMailHeaderValues += "</BCC" + sPrintPrefix + ">";
			sMailHeaderValues += "<BCC_Info" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sToAddInfo);
			sMailHeaderValues += "</BCC_Info" + sPrintPrefix + ">";
			sMailHeaderValues += "<HiddenBCC" + sPrintPrefix + ">";
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sHiddenTo);
			sMailHeaderValues += "</HiddenBCC" + sPrintPrefix + ">";

			sMailHeaderValues += "<Subject" + sPrintPrefix + ">";
			// The ampersand is replaced before XML encoding, so it ends up escaped twice. For
			// example, "A & B" becomes "A &amp;amp; B" in the XML and reads "A &amp; B" after one
			// decode.
			sTo = StringFunctions.Replace(oMail.sSubject, "&", "&amp;", true);
			sMailHeaderValues += XmlFunctions.gsXMLEncode(sTo);
			sMailHeaderValues += "</Subject" + sPrintPrefix + ">";

			sMailHeaderValues += "</VALUES>";
			return sMailHeaderValues;
		
		}

		/// <summary>
		/// Builds the header for resending a mail as a new one. The element names carry no prefix,
		/// and the visible To, CC and BCC elements are always written empty.
		/// </summary>
		public static string gsGetMailHeaderReSendValues(ClientInfo oClientInfo, EMail oMail)
		{
			// An ID is always assigned, replacing the mail's existing one.
			oMail.lMailID = RecordID.glGetNextRecordID(oClientInfo, "tdMailInfos");

			System.Text.StringBuilder sValues = new System.Text.StringBuilder();
			sValues.Append("<VALUES>");

			sValues.Append("<MailID>");
			sValues.Append(oMail.lMailID);
			sValues.Append("</MailID>");

			sValues.Append("<Priority>");
			sValues.Append((int)oMail.lPriority);
			sValues.Append("</Priority>");

			// From
			sValues.Append("<From>");
			sValues.Append(XmlFunctions.gsXMLEncode(oMail.oFrom.sAddress));
			sValues.Append("</From>");

			//From add
			sValues.Append("<FromAdd>");
			// When no extra sender address is stored, the plain sFrom value is used instead.
			if (string.IsNullOrEmpty(oMail.sFromAdd))
				sValues.Append(XmlFunctions.gsXMLEncode(oMail.sFrom));
			else
				sValues.Append(XmlFunctions.gsXMLEncode(oMail.sFromAdd));
			sValues.Append("</FromAdd>");


			// To
			string sInfo = "";
			string STo = "";

			foreach (EMailAddress a in oMail.colTo)
			{
				// Unresolved addresses are resolved from their address before sAddress and the
				// info span are read.
				if (!a.bAssigned)
					a.SetInfoFromEMail(oClientInfo);

				if (STo.bIsNotNullOrEmpty())
					STo += "$;$";
				STo += a.sAddress;
				if (sInfo.bIsNotNullOrEmpty())
					sInfo += "; ";
				// Every list here, To and BCC included, passes type 2 to the lookup button. Unlike
				// gsGetMailHeaderValues, the separators of the two strings are decided
				// independently.
				sInfo += sGetAddressInfo(oClientInfo, a, true, 2, true);
			}

			sValues.Append("<To>");
			sValues.Append("</To>");
			sValues.Append("<HiddenTo>");
			sValues.Append(XmlFunctions.gsXMLEncode(STo));
			sValues.Append("</HiddenTo>");
			sValues.Append("<To_Info>");
			sValues.Append(XmlFunctions.gsXMLEncode(sInfo));
			sValues.Append("</To_Info>");



			//CC
			sInfo = "";
			STo = "";
			sValues.Append("<CC>");
			sValues.Append("</CC>");
			foreach (EMailAddress a in oMail.colCC)
			{
				if (!a.bAssigned)
					a.SetInfoFromEMail(oClientInfo);

				if (STo.bIsNotNullOrEmpty())
					STo += "$;$";
				STo += a.sAddress;
				if (sInfo.bIsNotNullOrEmpty())
					sInfo += "; ";
				sInfo += sGetAddressInfo(oClientInfo, a, true, 2, true);
			}
			sValues.Append("<CC_Info>");
			sValues.Append(XmlFunctions.gsXMLEncode(sInfo));
			sValues.Append("</CC_Info>");
			sValues.Append("<HiddenCC>");
			sValues.Append(XmlFunctions.gsXMLEncode(STo));
			sValues.Append("</HiddenCC>");

			// BCC
			sInfo = "";
			STo = "";
			sValues.Append("<BCC>");
			sValues.Append("</BCC>");
			foreach (EMailAddress a in oMail.colBCC)
			{
				if (!a.bAssigned)
					a.SetInfoFromEMail(oClientInfo);

				if (STo.bIsNotNullOrEmpty())
					STo += "$;$";
				STo += a.sAddress;
				if (sInfo.bIsNotNullOrEmpty())
					sInfo += "; ";
				sInfo += sGetAddressInfo(oClientInfo, a, true, 2, true);
			}
			sValues.Append("<BCC_Info>");
			sValues.Append(XmlFunctions.gsXMLEncode(sInfo));
			sValues.Append("</BCC_Info>");
			sValues.Append("<HiddenBCC>");
			sValues.Append(XmlFunctions.gsXMLEncode(STo));
			sValues.Append("</HiddenBCC>");

			//Betreff
			sValues.Append("<Subject>");
			// The subject gets the same double ampersand escaping as in gsGetMailHeaderValues.
			sValues.Append(XmlFunctions.gsXMLEncode(StringFunctions.Replace(oMail.sSubject, "&", "&amp;", true)));
			sValues.Append("</Subject>");

			// Here the permission elements come after Subject. Priority and From come first.
			sValues.Append("<MailPermission>");
			sValues.Append((int)oMail.lMailPermission);
			sValues.Append("</MailPermission>");
			sValues.Append("<MailPermissionDesc>");
			sValues.Append(XmlFunctions.gsXMLEncode(oMail.sMailPermission));
			sValues.Append("</MailPermissionDesc>");

			sValues.Append("</VALUES>");
			return sValues.ToString();
		
		}

		/// <summary>
		/// Builds the header of an answer (bAnswer true) or a forward (false). The original mail is
		/// the source: its record ID is overwritten, and its CC, BCC and template addresses may be
		/// changed. When neither bAll is set nor a template is given, no CC_Info, BCC or Hidden
		/// CC/BCC elements are written.
		/// </summary>
		public static string gsGetMailHeaderAnswerValues(ClientInfo oClientInfo, EMail oMail, bool bAll, bool bAnswer, int lTemplateID=0)
		{
			// Pki
			EMailAddress oFrom = new EMailAddress();
			// The new mail is always sent from the current user's default sender, not from the
			// original recipient. This address also filters the user out of the copied recipient
			// lists.
			oFrom.SetDefaultFrom(oClientInfo, oClientInfo.oClientProperties.sCurrentUser);

			// oMail.lMailID now holds the new mail's ID. The original mail's ID is not written
			// anywhere in the output.
			oMail.lMailID = RecordID.glGetNextRecordID(oClientInfo, "tdMailInfos");

			System.Text.StringBuilder sValues = new System.Text.StringBuilder();
			sValues.Append("<VALUES>");

			sValues.Append("<MailID>");
			sValues.Append(oMail.lMailID);
			sValues.Append("</MailID>");

			// Priority is taken over from the original mail.
			sValues.Append("<Priority>");
			sValues.Append((int)oMail.lPriority);
			sValues.Append("</Priority>");

			// From
			sValues.Append("<From>");
			sValues.Append(XmlFunctions.gsXMLEncode(oFrom.sAddress));
			sValues.Append("</From>");

			//From add
			sValues.Append("<FromAdd>");
			//Notwendig für PIM-Emails
			sValues.Append(XmlFunctions.gsXMLEncode(oMail.sFromAdd));
			sValues.Append("</FromAdd>");

			//To bleibt leer, da bestätigung
			sValues.Append("<To>");
			sValues.Append("</To>");

			string sAddInfo = "";
			string sTo = "";
			// Only an answer gets a recipient. A forward leaves HiddenTo and To_Info out.
			if (bAnswer)
			{
				EMailAddress a = new EMailAddress();
				// The reply goes to Reply-To unless it is empty or equals the translated
				// unknown-sender text, in which case the original sender is used.
				if (oMail.oReplyTo.sEMail.bIsNullOrEmpty() || oMail.oReplyTo.sEMail == Sys.Main.Dictionary.gsTranslate(oClientInfo, "unbekannter Absender"))
				{
					if (!oMail.oFrom.bAssigned)
						oMail.oFrom.SetInfoFromEMail(oClientInfo);
					sAddInfo = sGetAddressInfo(oClientInfo, oMail.oFrom, true, 1, true);
					a = oMail.oFrom;
				}
				else
				{
					if (!oMail.oReplyTo.bAssigned)
						oMail.oReplyTo.SetInfoFromEMail(oClientInfo);
					sAddInfo = sGetAddressInfo(oClientInfo, oMail.oReplyTo, true, 1, true);
					a = oMail.oReplyTo;
				}

				sValues.Append("<HiddenTo>");
				sValues.Append(XmlFunctions.gsXMLEncode(a.sAddress));
				sValues.Append("</HiddenTo>");

				sValues.Append("<To_Info>");
				sValues.Append(XmlFunctions.gsXMLEncode(sAddInfo));
				sValues.Append("</To_Info>");

			}

			// CC
			// also Antwort an alle, dann EMail Addressen einfügen
			sValues.Append("<CC>");
			sValues.Append("</CC>");

			sTo = "";
			sAddInfo = "";
			// Reply to all. Template addresses are added to the original's collections first, so
			// they pass through the same loops and the same filtering against the user's own
			// address.
			if (bAll)
			{
				// Template-Adressen holen, bevor Antwort-Adressen gefüllt werden
				oMail.gAddTemplateAdresses(oClientInfo, lTemplateID);
				
				foreach (EMailAddress a in oMail.colCC)
				{
					// Nur wenn nicht der eigene Absender
					if (!string.Equals(a.sEMail, oFrom.sEMail, StringComparison.CurrentCultureIgnoreCase))
					{
						if (!a.bAssigned)
							a.SetInfoFromEMail(oClientInfo);
						if (sTo.bIsNotNullOrEmpty())
							sTo += "$;$";
						sTo += a.sAddress;
						if (sAddInfo.bIsNotNullOrEmpty())
							sAddInfo += "; ";
						sAddInfo += sGetAddressInfo(oClientInfo, a, true, 2, true);
					}
				}


				// The original To recipients are appended to the same list, so they become CC of
				// the new mail after the original CC entries.
				foreach (EMailAddress a in oMail.colTo)
				{
					// Nur wenn nicht der eigene Absender
					if (!string.Equals(a.sEMail, oFrom.sEMail, StringComparison.CurrentCultureIgnoreCase))
					{
						if (!a.bAssigned)
							a.SetInfoFromEMail(oClientInfo);

						if (sTo.bIsNotNullOrEmpty())
							sTo += "$;$";

						sTo += a.sAddress;

						if (sAddInfo.bIsNotNullOrEmpty())
							sAddInfo += "; ";
						sAddInfo += sGetAddressInfo(oClientInfo, a, true, 2, true);
					}
				}

				sValues.Append("<CC_Info>");
				// The CC list is computed in both modes, but it is written only for an answer. A
				// forward to all keeps only the BCC part.
				if (bAnswer)
					sValues.Append(XmlFunctions.gsXMLEncode(sAddInfo));
				sValues.Append("</CC_Info>");

				sValues.Append("<HiddenCC>");
				if (bAnswer)
					sValues.Append(XmlFunctions.gsXMLEncode(sTo));
				sValues.Append("</HiddenCC>");

				// BCC
				sAddInfo = "";
				sTo = "";
				sValues.Append("<BCC>");
				sValues.Append("</BCC>");
				// BCC is written whenever bAll is set, whatever bAnswer is.
				foreach (EMailAddress a in oMail.colBCC)
				{
					// Nur wenn nicht der eigene Absender
					if (!string.Equals(a.sEMail, oFrom.sEMail, StringComparison.CurrentCultureIgnoreCase))
					{
						if (!a.bAssigned)
							a.SetInfoFromEMail(oClientInfo);
						if (sTo.bIsNotNullOrEmpty())
							sTo += "$;$";
						sTo += a.sAddress;
						if (sAddInfo.bIsNotNullOrEmpty())
							sAddInfo += "; ";
						sAddInfo += sGetAddressInfo(oClientInfo, a, true, 3, true);
					}
				}
				sValues.Append("<BCC_Info>");
				sValues.Append(XmlFunctions.gsXMLEncode(sAddInfo));
				sValues.Append("</BCC_Info>");

				sValues.Append("<HiddenBCC>");
				sValues.Append(XmlFunctions.gsXMLEncode(sTo));
				sValues.Append("</HiddenBCC>");
			}
			else if (lTemplateID != 0)
			{
				// Nur im Antwortfall, nicht im FWD Fall
				oMail.colCC = new Collection();
				oMail.colBCC = new Collection();
				// Both collections were replaced just above, so the lists built next contain only
				// the template's addresses, minus the user's own.
				oMail.gAddTemplateAdresses(oClientInfo, lTemplateID);

				foreach (EMailAddress a in oMail.colCC)
				{
					// Nur wenn nicht der eigene Absender
					if (!string.Equals(a.sEMail, oFrom.sEMail, StringComparison.CurrentCultureIgnoreCase))
					{
						if (!a.bAssigned)
							a.SetInfoFromEMail(oClientInfo);

						if (sTo.bIsNotNullOrEmpty())
							sTo += "$;$";
						sTo += a.sAddress;
						if (sAddInfo.bIsNotNullOrEmpty())
							sAddInfo += "; ";
						sAddInfo += sGetAddressInfo(oClientInfo, a, true, 2, true);
					}
				}
				sValues.Append("<CC_Info>");
				sValues.Append(XmlFunctions.gsXMLEncode(sAddInfo));
				sValues.Append("</CC_Info>");

				sValues.Append("<HiddenCC>");
				sValues.Append(XmlFunctions.gsXMLEncode(sTo));
				sValues.Append("</HiddenCC>");

				// BCC
				sAddInfo = "";
				sTo = "";
				sValues.Append("<BCC>");
				sValues.Append("</BCC>");
				foreach (EMailAddress a in oMail.colBCC)
				{
					// Nur wenn nicht der eigene Absender
					if (!string.Equals(a.sEMail, oFrom.sEMail, StringComparison.CurrentCultureIgnoreCase))
					{
						if (!a.bAssigned)
							a.SetInfoFromEMail(oClientInfo);

						if (sTo.bIsNotNullOrEmpty())
							sTo += "$;$";
						sTo += a.sAddress;
						if (sAddInfo.bIsNotNullOrEmpty())
							sAddInfo += "; ";
						sAddInfo += sGetAddressInfo(oClientInfo, a, true, 3, true);
					}
				}
				sValues.Append("<BCC_Info>");
				sValues.Append(XmlFunctions.gsXMLEncode(sAddInfo));
				sValues.Append("</BCC_Info>");

				sValues.Append("<HiddenBCC>");
				sValues.Append(XmlFunctions.gsXMLEncode(sTo));
				sValues.Append("</HiddenBCC>");
			}

			//Betreff
			sValues.Append("<Subject>");
			// An answer uses the translated "AW:" prefix and a forward uses the translated "WG:"
			// prefix.
			string sPrefix;
			if (bAnswer)
				sPrefix = Sys.Main.Dictionary.gsTranslate(oClientInfo, "AW:");
			else
				sPrefix = Sys.Main.Dictionary.gsTranslate(oClientInfo, "WG:");  // forward

			// An existing prefix is not repeated. With untranslated text, "Offer" becomes "AW:
			// Offer" while "AW: Offer" stays as it is. The check is an exact, case-sensitive
			// comparison of the subject's start.
			if (StringFunctions.Left(oMail.sSubject, sPrefix.Length) == sPrefix)
				sPrefix = "";
			else
				sPrefix += " ";

			sValues.Append(Sys.Xml.XmlFunctions.gsXMLEncode(sPrefix + StringFunctions.Replace(oMail.sSubject, "&", "&amp;", true)));
			sValues.Append("</Subject>");


			//Antwortmail
			sValues.Append("<AnswerMailID>" + oMail.lAnswerMailID.ToString() + "</AnswerMailID>");

			// AnswerMode 1 marks an answer and 2 a forward.
			if (bAnswer)
				sValues.Append("<AnswerMode>1</AnswerMode>");
			else
				sValues.Append("<AnswerMode>2</AnswerMode>");

			sValues.Append("<MailPermission>");
			sValues.Append((int)oMail.lMailPermission);
			sValues.Append("</MailPermission>");
			sValues.Append("<MailPermissionDesc>");
			sValues.Append(XmlFunctions.gsXMLEncode(oMail.sMailPermission));
			sValues.Append("</MailPermissionDesc>");

			sValues.Append("</VALUES>");		
			return sValues.ToString();
		}

		/// <summary>
		/// Builds the reply body in both formats from the signature, the quoted answer part and the
		/// incoming mail, and always returns true.
		/// </summary>
		public static bool gbGetAnswer(ClientInfo oClientinfo, string sAddSignatur, string sAnswerHTML, string sInHTML, string sInText, ref string sOutHTML, ref string sOutText)
		{
			string sSep;

			string sDefaultSettingsCSS = MailDefaultProperties.gsGetDefaultEditStyleCSS(oClientinfo);
			// The style attribute is written only when a default edit CSS exists. Otherwise the
			// DIVs get no style.
			if (sDefaultSettingsCSS.bIsNotNullOrEmpty())
				sDefaultSettingsCSS = " style=\"" + sDefaultSettingsCSS + "\" ";


			// Layout: signature, three styled blank lines, a bordered block holding sAnswerHTML
			// between the Start/End Signature markers, a blank line, then the incoming HTML.
			sOutHTML = sAddSignatur + "<DIV " + sDefaultSettingsCSS + ">&nbsp;</DIV><DIV " + sDefaultSettingsCSS + ">&nbsp;</DIV><DIV " + sDefaultSettingsCSS + ">&nbsp;</DIV>" +

					  "<DIV style=\"BORDER-TOP: black 1px solid; BORDER-BOTTOM: black 1px solid\">" +
					  "<!-- Start Signature -->" +            
					  sAnswerHTML +
					  "<!-- End Signature -->" +			
					  "</DIV>" +			
					 
					  "<DIV " + sDefaultSettingsCSS + ">&nbsp;</DIV><DIV>" + sInHTML + "</DIV>";


			// This literal line is placed around the answer part in the plain text body.
			sSep = "————————————————————————————————————————————————————";
			// Reassigned only after the HTML above is built, so the HTML keeps the unconverted
			// answer.
			sAnswerHTML = gsConvertMailText(sAnswerHTML, false);
			// The answer is converted twice, by gsConvertMailText and then gsConvertHTML2Plain. No
			// line break is added between it and the second separator, and sInText is appended
			// unchanged.
			sOutText = StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + StringFunctions.gsConvertHTML2Plain(sAddSignatur) + StringFunctions.vbCrLf() + 
			sSep + StringFunctions.vbCrLf() + 
			StringFunctions.gsConvertHTML2Plain(sAnswerHTML) +	sSep + StringFunctions.vbCrLf() +
			sInText;
			return true;
		} // gbGetAnswer

		//Adressanzeige mit Lookup-Button
		public static string sGetAddressInfo(ClientInfo oclientinfo, EMailAddress oAddress, bool bWrite, int lType, bool bWithRealQuote)
		{
			// Placeholders: $1$ is the shown name, $2$ the lookup button and $3$ the tooltip
			// address. The result is raw HTML, and callers XML-encode it again when they put it
			// into an element.
			string sTemp = "<SPAN title='$3$'>$1$&nbsp;$2$</SPAN>";
			string sType;
			string sVal;
			// Order of precedence: a private address only when no contact and no address is set,
			// then mailing list, contact and address. Example: lContactID 5 with lAddressID 9
			// gives type "Contacts" and value 5.
			if ((oAddress.lPrivateMailAddressID) > 0 & (oAddress.lContactID == 0) & (oAddress.lAddressID == 0))
			{
				sType = "MailPrivateAddresses";
				sVal = Convert.ToString(oAddress.lPrivateMailAddressID);
			}
			else if ((oAddress.lMailingListID > 0))
			{
				sType = "MailingLists";
				sVal = Convert.ToString(oAddress.lMailingListID);
			}
			else if ((oAddress.lContactID > 0))
			{
				sType = "Contacts";
				sVal = Convert.ToString(oAddress.lContactID);
			}
			else if ((oAddress.lAddressID > 0))
			{
				sType = "Addresses";
				sVal = Convert.ToString(oAddress.lAddressID);
			}
			else
			{
				// Unresolved addresses pass the JavaScript-encoded address between $RealQuot$
				// markers, which are later turned into double quotes or kept as they are.
				sType = "Unknown";
				sVal = "$RealQuot$" + System.Web.HttpUtility.JavaScriptStringEncode(oAddress.sEMail) + "$RealQuot$";
			}
			// Id and name join the four IDs. Address 9 with contact 5 gives "cmd9_5_0_0".
			string sLink = "<button id='cmd" + oAddress.lAddressID.ToString() + "_" + oAddress.lContactID.ToString() + "_" + oAddress.lMailingListID.ToString() + "_" + oAddress.lPrivateMailAddressID.ToString() + "' name='cmd" + oAddress.lAddressID.ToString() + "_" + oAddress.lContactID.ToString() + "_" + oAddress.lMailingListID.ToString() + "_" + oAddress.lPrivateMailAddressID.ToString() + "' ";
			sLink += " style='width:15px;height:15px;' ";
			// Example: mShowContextContacts(5,<bWrite via glCInt>,2). The menu function name is
			// built from sType.
			sLink += (" onclick='mShowContext" + sType + "(" + sVal + "," + (DataTypeFunctions.glCInt(bWrite)).ToString() + "," + lType.ToString() + "); return false;' ");
			sLink += ("><img src='" + oclientinfo.sWebPageRoot + "/images/button_menu.gif'></button>");
			//nur noch Addressbuch
			bool bShowLink = bWrite || sType != "Unknown";
			// In read mode the button appears only for addresses known to the address book. In
			// write mode it appears for every address.
			if (bShowLink)
			{
				if (oAddress.sEMail != oAddress.sEMailAlias && oAddress.sEMailAlias.bIsNotNullOrEmpty())
				{
					//Anzeige in der Anzeige verbergen, Benutzereinstellung
					string sSQL = "PropertyName='NotShowMailAddress' AND UserID=" + oclientinfo.oClientProperties.sCurrentUser.gs2Sql();
					// The per-user NotShowMailAddress setting shows only the alias. A missing
					// value converts through gbCBool from the empty default.
					bool bHideAddress = DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oclientinfo, "PropertyValue", "tdMailDefaultProperties", sSQL, "", PublicEnums.wfEnumDataSources.wfDataSourceData));
					if (bHideAddress)
					{
						sTemp = StringFunctions.Replace(sTemp, "$1$", XmlFunctions.gsXMLEncode(oAddress.sEMailAlias));
					}
					else
					{
						sTemp = StringFunctions.Replace(sTemp, "$1$", XmlFunctions.gsXMLEncode(oAddress.sEMailAlias + " [" + oAddress.sEMail + "]"));
					}
				}
				else
					sTemp = StringFunctions.Replace(sTemp, "$1$", XmlFunctions.gsXMLEncode(oAddress.sEMail));
				sTemp = StringFunctions.Replace(sTemp, "$2$", sLink);
				sTemp = StringFunctions.Replace(sTemp, "$3$", XmlFunctions.gsXMLEncode(oAddress.sEMail));
			}
			else
			{
				//nur anzeigen, nicht rein lassen keine Externen
				if (oAddress.sEMail != oAddress.sEMailAlias && oAddress.sEMailAlias.bIsNotNullOrEmpty())
				{
					sTemp = StringFunctions.Replace(sTemp, "$1$", XmlFunctions.gsXMLEncode(oAddress.sEMailAlias + " [" + oAddress.sEMail + "]"));
				}
				else
					sTemp = StringFunctions.Replace(sTemp, "$1$", XmlFunctions.gsXMLEncode(oAddress.sEMail));
				// Without a button the tooltip is also cleared, so the span shows only the name.
				sTemp = StringFunctions.Replace(sTemp, "$3$", "");
				sTemp = StringFunctions.Replace(sTemp, "$2$", "");
			}

			// Every call in this file passes true, so any $RealQuot$ markers stay in the returned
			// HTML.
			if (!bWithRealQuote)
				sTemp = StringFunctions.Replace(sTemp, "$RealQuot$", "\"");

			return sTemp;
		}


		/// <summary>
		/// Converts URLs with the second argument fixed to true. gbGetContentBody uses this
		/// overload for plain-only mails.
		/// </summary>
		public static string gsGetURLReplace(string sHTML)
		{
			return gsGetURLReplace(sHTML, true);
		}
	}
}
