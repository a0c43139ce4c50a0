/*
 * Runs mail rule actions and evaluates mail rule conditions. It also sends mail through a
 * configured mail web service. RuleCheckCondition.OnAfter reacts to mail events (save, move, read,
 * delete) by loading the rules of the mail's folder and testing each active condition through an
 * object created from tsMailRuleConditions. It then calls RuleFunctions.gbRunRules for matching
 * rules. RuleActionDefault.gbRunAction dispatches an action name to one of five private handlers.
 * Each handler reads its settings from tdMailRuleActionProperties, keyed by rule ID and action
 * name. The auto-reply handler keeps a per-rule, per-sender send log in tdMailRuleAutoAnswerLog so
 * it can throttle repeated replies.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Xml;
using dorrador.FrontendSystem.AspDialog;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{
	public partial class MailTools
	{
		/// <summary>
		/// Sends a mail via the mail web service configured in the settings.
		/// </summary>
		public static bool gbSendMailDorradorWebService(ClientInfo oClientInfo, wfEnumBodyFormat lMailFormat, string sFrom, string sTo, string sCC, string sBCC, string sSubject, string sBody, int lAttachmentType)
		{
			// An empty or whitespace URL setting disables the web service path entirely, and the
			// method returns false without logging anything.
			string sUrl = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "SettingValue", "tsSettings", "Setting='DorradorMailServiceURL'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (string.IsNullOrWhiteSpace(sUrl))
			{
				return false;
			}

			string sPassword = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "SettingValue", "tsSettings", "Setting='DorradorMailServicePW'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			dorrador.BusinessTasks.Base.MailTools.DorradorMailService.MailService _MailService = new dorrador.BusinessTasks.Base.MailTools.DorradorMailService.MailService();
			_MailService.Url = sUrl;

			string gsSendMailAttachmentsRet = string.Empty;
			try
			{
				// The call passes the format enum as its integer value. If it throws, the
				// exception is logged and the return value stays empty, so the check below also
				// fails, logs a second event and returns false.
				gsSendMailAttachmentsRet = _MailService.gsSendMailAttachments(sPassword, (int)lMailFormat, sFrom, sTo, sCC, sBCC, sSubject, sBody, lAttachmentType);
			}
			catch (Exception exc)
			{
				oClientInfo.LogSysEvent("Error on sending DorradorSysMail (gbSendDorradorSysMail) via WebService-Server: " + sUrl + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + "Error: " + exc.Message + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + exc.StackTrace);
			}
			// Only the exact reply "OK;" (compared case-insensitively) counts as success; any
			// other reply, including an empty one, is logged as a service error.
			if (gsSendMailAttachmentsRet.ToUpper() != "OK;")
			{
				oClientInfo.LogSysEvent("Error on sending DorradorSysMail (gbSendDorradorSysMail) via WebService-Server: " + sUrl + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + "Message: The WebService responded 'ERROR;'. See Eventlog on WebService-Server for more details.");
			}
			else
			{
				return true;
			}
			return false;
		}
	}

	#region ## RuleActions ##
	/// <summary>
	/// Default implementation of IMailRuleAction. Each handler receives the rule ID and the action
	/// name, and uses both to look up its own rows in tdMailRuleActionProperties.
	/// </summary>
	public class RuleActionDefault : IMailRuleAction
	{
		public bool gbRunAction(ClientInfo oClientInfo, int lMailRuleID, string sRuleAction, EMail oMail)
		{
			// The action name must match one of the five cases exactly (case-sensitive string
			// switch); any other name returns false without doing anything.
			switch (sRuleAction)
			{
				case "MoveToFolder":
					return mbActionMoveToFolder(oClientInfo, oMail, lMailRuleID, sRuleAction);

				case "AutoReply":
					return mbActionAutoReply(oClientInfo, oMail, lMailRuleID, sRuleAction);

				case "Forward":
					return mbActionForward(oClientInfo, oMail, lMailRuleID, sRuleAction);

				case "ImportAttachment":
					return mbActionImportAttachment(oClientInfo, oMail, lMailRuleID, sRuleAction);

				case "ChangeAddress":
					return mbActionChangeAddress(oClientInfo, oMail, lMailRuleID, sRuleAction);
				default:
					break;
			}

			return false;
		}
		private bool mbActionMoveToFolder(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailActionName)
		{
			// When no FolderID property exists, the lookup default of 0 is passed on to gbMoveMail
			// as the target folder.
			int lFolderID = DataMethods.glGetDBValue(oClientInfo, "ActionProp", "tdMailRuleActionProperties", "MailRuleID=" + lMailRuleID.ToString() + " AND MailActionName=" + DataTools.gsStr2Sql(sMailActionName) + " AND ActionName='FolderID'", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			return oMail.gbMoveMail(oClientInfo, lFolderID);
		}
		/// <summary>
		/// Sets the newsletter opt-out for the sender's contact or address, called by RuleAction ChangeAddress
		/// </summary>
		/// <param name="oClientInfo"></param>
		private bool mbActionChangeAddress(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailActionName)
		{
			int lAddressID, lContactID;

			// The NoNewsletters property is stored as a number; any non-zero value means opt-out,
			// and the value itself is written unchanged into the NoNewsletters column below.
			int lNoNewsletters = DataMethods.glGetDBValue(oClientInfo, "ActionProp", "tdMailRuleActionProperties", "MailRuleID=" + lMailRuleID.ToString() + " AND MailActionName=" + DataTools.gsStr2Sql(sMailActionName) + " AND ActionName='NoNewsletters'", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			lAddressID = oMail.oFrom.lAddressID;
			lContactID = oMail.oFrom.lContactID;
			int lNewsletterRegistrationState;

			// Example: NoNewsletters=1 gives state statUsrUnregistered; NoNewsletters=0 gives
			// statOptInRegistered, so the same action can also re-register a sender.
			if (lNoNewsletters != 0)
				lNewsletterRegistrationState = (int)enumNewsletterRegistrationState.statUsrUnregistered;
			else
				lNewsletterRegistrationState = (int)enumNewsletterRegistrationState.statOptInRegistered;

			// A linked contact takes precedence over a linked address. If the sender has neither,
			// nothing is updated, yet the method still reports success.
			if (lContactID != 0)
				DataMethods2.glDBUpdate(oClientInfo, "tdContacts", "NoNewsletters=" + lNoNewsletters.ToString() + ", NewsletterRegistrationState = " + lNewsletterRegistrationState.ToString(), "ContactID=" + lContactID.ToString());
			else if (lAddressID != 0)
				DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "NoNewsletters=" + lNoNewsletters.ToString() + ", NewsletterRegistrationState = " + lNewsletterRegistrationState.ToString(), "AddressID=" + lAddressID.ToString());

			return true;
		}
		private bool mbActionAutoReply(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailActionName)
		{
			// Returning true here counts as handled, so the rule does not report a failure for
			// skipped automatic mails.
			if (oMail.bIsAutoSubmitted)
			{
				//Auto-reply E-Mails should never be answered with auto-reply.
				return true;
			}

			Recordset rstRuleAction;
			string sSignature;
			string sRemark = string.Empty;
			int lTemplateNeutralID = 0;
			int lTemplatePersonalID = 0;
			int lTemplateSignatureID = 0;
			int lSendAutoAnswerInterval = (int)enumMailRuleAutoAnswerInterval.AlwaysSend;
			string sTo;
			string sFormat;
			string sUserName = string.Empty;
			string sDocs = string.Empty;
			string sAttachment;
			EMailAddress oFrom;
			int lTo;

			// Reads every property row for this action. The loop keeps the last value seen per
			// name. Missing rows leave the defaults: template IDs 0 and interval AlwaysSend.
			rstRuleAction = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailRuleActionProperties", "MailRuleID=" + lMailRuleID.ToString() + " AND MailActionName=" + DataTools.gsStr2Sql(sMailActionName));

			while (!rstRuleAction.EOF)
			{
				switch (rstRuleAction["ActionName"].sValue)
				{
					case "TemplateIDNeutral":
						lTemplateNeutralID = rstRuleAction["ActionProp"].lValue;
						break;

					case "TemplateIDPersonal":
						lTemplatePersonalID = rstRuleAction["ActionProp"].lValue;
						break;

					case "TemplateIDSignatur":
						lTemplateSignatureID = rstRuleAction["ActionProp"].lValue;
						break;

					case "SendFrequency":
						lSendAutoAnswerInterval = rstRuleAction["ActionProp"].lValue;
						break;
				}
				rstRuleAction.MoveNext();
			}


			string sWhere;
			// The log is keyed by rule and sender address, so throttling is tracked separately per
			// rule and per sender.
			sWhere = "MailRuleID=" + lMailRuleID.ToString() + " AND EMail=" + oMail.sFrom.gs2Sql();

			// Evaluated before the cleanup below, so it still sees today's entry even when
			// AlwaysSend deletes it.
			bool bSentToday = DataMethods.gbDBExists(oClientInfo, "MailRuleID", "tdMailRuleAutoAnswerLog", DataTools.gsClauseAnd(sWhere, "SendDate = " + DataTools.gsDate2Sql(DateTime.Today)));

			// Expires old log entries according to the interval; a remaining entry then blocks the
			// reply at the next check. Example for SendOnceEveryWeek: an entry from eight days ago
			// is deleted and a reply goes out, while one from three days ago survives and
			// suppresses it. SendOnceADay keeps only today's entry, and SendOnce never deletes.
			switch ((enumMailRuleAutoAnswerInterval)lSendAutoAnswerInterval)
			{
				case enumMailRuleAutoAnswerInterval.AlwaysSend:
					DataMethods2.glDBDelete(oClientInfo, "tdMailRuleAutoAnswerLog", sWhere);
					break;

				case enumMailRuleAutoAnswerInterval.SendOnce:
					//Alles stehenlassen
					break;

				case enumMailRuleAutoAnswerInterval.SendOnceEveryWeek:
					DataMethods2.glDBDelete(oClientInfo, "tdMailRuleAutoAnswerLog", DataTools.gsClauseAnd(sWhere, "SendDate <= " + DataTools.gsDate2Sql(DateTime.Today.AddDays(-7))));
					break;

				case enumMailRuleAutoAnswerInterval.SendOnceEveryMonth:
					DataMethods2.glDBDelete(oClientInfo, "tdMailRuleAutoAnswerLog", DataTools.gsClauseAnd(sWhere, "SendDate <= " + DataTools.gsDate2Sql(DateTime.Today.AddMonths(-1))));
					break;

				case enumMailRuleAutoAnswerInterval.SendOnceADay:
					DataMethods2.glDBDelete(oClientInfo, "tdMailRuleAutoAnswerLog", DataTools.gsClauseAnd(sWhere, "SendDate <= " + DataTools.gsDate2Sql(DateTime.Today.AddDays(-1))));
					break;
			}

			// Any surviving log row for this rule and sender means a reply was already sent within
			// the interval; the mail counts as handled.
			if (DataMethods.gbDBExists(oClientInfo, "MailRuleID", "tdMailRuleAutoAnswerLog", sWhere))
			{
				return true;
			}
			else
			{
				// Falls back to the From address when Reply-To is empty or when gsCheckEmailAdress
				// returns a non-empty result for it. Either chosen address is filled from the
				// database on demand if not yet assigned.
				if (oMail.oReplyTo.sEMail.bIsNullOrEmpty() || oMail.oReplyTo.sEMail.bIsNotNullOrEmpty() && BasicFunctions.gsCheckEmailAdress(oMail.oReplyTo.sEMail).bIsNotNullOrEmpty())
				{
					//Reply To ist ungültig -> Standard gültige Adresse benutzen
					if (!oMail.oFrom.bAssigned)
						oMail.oFrom.SetInfoFromEMail(oClientInfo);

					oFrom = oMail.oFrom;
				}
				else
				{
					if (!oMail.oReplyTo.bAssigned)
						oMail.oReplyTo.SetInfoFromEMail(oClientInfo);

					oFrom = oMail.oReplyTo;
				}


				// The personal template is used only when the recipient resolves to a known
				// address. Example: personal=5, neutral=7, AddressID=0 picks 7; with neutral=0 it
				// still picks 5; with both 0, lTo stays 0.
				if (lTemplatePersonalID != 0 && oFrom.lAddressID != 0)
				{
					lTo = lTemplatePersonalID;
				}
				else
				{
					if (lTemplateNeutralID != 0)
					{
						lTo = lTemplateNeutralID;
					}
					else
					{
						lTo = lTemplatePersonalID;
					}
				}

				// The owner of the folder holding the incoming mail decides which templates are
				// visible: only templates owned by that user or by '*' pass the checks below.
				sUserName = DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + oMail.lFolderID.ToString());

				if (lTo != 0)
				{
					QueryParams qpTemplateNeutral = new QueryParams("MailTemplateID", lTo);
					qpTemplateNeutral.AddParamString("Owner", sUserName);

					if (!DataMethods.gbDBExistsPQ(oClientInfo, "MailTemplateID", "tdMailTemplates", "MailTemplateID=@MailTemplateID AND (Owner='*' OR Owner=@Owner)", qpTemplateNeutral))
						lTo = 0;
				}

				if (lTemplateSignatureID != 0)
				{
					QueryParams qpTemplateSignatur = new QueryParams("MailTemplateID", lTemplateSignatureID);
					qpTemplateSignatur.AddParamString("Owner", sUserName);

					// A signature template must also be flagged ShowSignature=-1; otherwise its ID
					// is reset to 0 and it is ignored for both the body and the sender lookup.
					if (!DataMethods.gbDBExistsPQ(oClientInfo, "MailTemplateID", "tdMailTemplates", "MailTemplateID=@MailTemplateID AND (Owner='*' OR Owner=@Owner) AND ShowSignature=-1", qpTemplateSignatur))
						lTemplateSignatureID = 0;
				}


				// For a shared folder owned by '*', the admin user stands in, and "Shop" is used
				// when no admin user is found. sAttachment is then passed as the user to the
				// template and address lookups below.
				if (sUserName == "*")
				{
					sAttachment = MailTools.gsGetAdminUser(oClientInfo);

					if (sAttachment.bIsNullOrEmpty())
						sAttachment = "Shop";
				}
				else
				{
					sAttachment = sUserName;
				}

				sSignature = string.Empty;

				if (lTo != 0)
				{
					// Fills sRemark and sDocs by reference alongside the returned text. The
					// document list is converted from semicolon-separated to comma-separated
					// before it is passed to gbSaveMail.
					sSignature = MailTools.gsGetTemplateText(oClientInfo, lTo, oFrom, ref sRemark, ref sDocs, sAttachment);

					if (!string.IsNullOrEmpty(sDocs))
						sDocs = sDocs.Replace(";", ",");
				}


				//Setze Absender der Auto-Reply Mail, versuche zuerst dies beim entsprechenden Template oder Signatur
				int lOutboxFolder = 0;
				sTo = string.Empty;
				string sAlias = string.Empty;


				// Sender resolution order: the From address of the signature template, then that
				// of the reply template. A candidate is accepted only when glGetOutgoingFolder
				// finds an outgoing folder for it (non-zero result), and its alias is then read
				// from the same template.
				if (lTemplateSignatureID != 0)
				{
					sTo = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + lTemplateSignatureID.ToString());
					if (!string.IsNullOrEmpty(sTo))
					{
						string sMail = "";
						lOutboxFolder = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sUserName, ref sTo, ref sMail);
						if (lOutboxFolder != 0)
						{
							sAlias = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFromAlias", "tdMailTemplates", "MailTemplateID=" + lTemplateSignatureID.ToString());
						}
					}
				}
				if (lOutboxFolder == 0 && lTo != 0)
				{
					sTo = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + lTo.ToString());
					if (!string.IsNullOrEmpty(sTo))
					{
						string sMail = "";
						lOutboxFolder = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sUserName, ref sTo, ref sMail);
						if (lOutboxFolder != 0)
						{
							sAlias = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFromAlias", "tdMailTemplates", "MailTemplateID=" + lTo.ToString());
						}
					}
				}


				if (lOutboxFolder > 0)
				{
					// The alias is applied only for a template-derived sender. Values containing
					// "$,$" are left as they are so that they are not wrapped into a display-name
					// address.
					if (!string.IsNullOrEmpty(sAlias)
						&& !sTo.Contains("$,$"))	//if it contains the delimiter, we do not construct a placeholder-mail
					{
						EMailAddress oAddress = new EMailAddress(sTo, sAlias);
						sTo = oAddress.sAddress;
					}
				}
				else
				{
					// No template sender applies, so the next candidate is the folder's own
					// address, then the user's default address, then the user's first address. The
					// last resort is the global DefaultOutgoingEMail property, used without an
					// outgoing-folder check.
					sTo = msGetFolderEMail(oClientInfo, oMail.lFolderID);
					string sMail = "";
					lOutboxFolder = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sUserName, ref sTo, ref sMail);

					if (lOutboxFolder == 0)
					{
						//Ordner hat keine ausgehende Adresse -> nehme Default outgoing Address
						sTo = EMailAddress.GetDefaultEMail(oClientInfo, sAttachment);
						string sDefaultMail = "";
						lOutboxFolder = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sAttachment, ref sTo, ref sDefaultMail);
						if (lOutboxFolder == 0)
						{
							//Es gibt keine Default outgoing Address -> nimm erste E-Mail Adresse die der User hat
							EMailAddress oAddress = new EMailAddress();
							oAddress.SetClientInfoAddress(oClientInfo, sAttachment);
							if (oAddress.bValid)
							{
								string sEmailAccount = "";
								lOutboxFolder = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sAttachment, ref oAddress.sEMail, ref sEmailAccount);
								if (lOutboxFolder != 0)
								{
									sTo = oAddress.sAddress;
								}
							}
						}
						if (lOutboxFolder == 0)
						{
							//get default outgoing email address otherwise...
							sTo = MailDefaultProperties.gsGetMailDefaultProperty(oClientInfo, "ALL", "DefaultOutgoingEMail");
						}
					}
				}


				string sSignaturePlain = string.Empty;
				//Signatur vorhanden? Wenn nicht, hole diese extra
				if (!(lTemplateSignatureID <= 0 && !string.IsNullOrEmpty(sSignature)) || !sSignature.Contains("$Signature"))
				{
					string sReplyRemark = "";
					string replyDocument = "";
					sSignaturePlain = MailTools.gsGetTemplateText(oClientInfo, lTemplateSignatureID, oFrom, ref sReplyRemark, ref replyDocument, sAttachment, true);
				}

				//Abfrage ob schon einmal eine Mail gesendet worden, wenn ja,
				//sende keine Mail mehr.
				if (bSentToday)
				{
					// This branch is reached only when no log entry survived the cleanup, which
					// happens when AlwaysSend deleted today's entry; such a sender is still not
					// answered twice on the same day if bHasEMailAddress holds.
					if (oMail.bHasEMailAddress(oMail.sFrom))
					{
						return true;
					}
				}

				//Wenn kein Auto-Reply-Text vorhanden, Standardtext verwenden
				if (string.IsNullOrWhiteSpace(sSignature))
				{
					// Built-in fallback body used when no template yields text; it is not run
					// through the translation dictionary.
					sSignature = "<DIV><FONT size=2 face=Arial,sans-serif>Sehr geehrte Damen und Herren,</FONT></DIV>";
					sSignature += "<DIV><FONT size=2 face=Arial,sans-serif></FONT>&nbsp;</DIV>";
					sSignature += "<DIV><FONT size=2 face=Arial,sans-serif>Ich bin derzeit nicht im Haus.</FONT></DIV>";
				}
				else if ( StringFunctions.InStr(-1,sSignature,"$FromDate$") > 0 || StringFunctions.InStr(-1,sSignature,"$ToDate$") > 0 || StringFunctions.InStr(-1,sRemark,"$FromDate$") > 0 || StringFunctions.InStr(-1,sRemark,"$ToDate$") > 0  )
				{
					//Datumsfelder ersetzen
					sWhere = "MailConditionName='Received' AND MailRuleID=" + lMailRuleID.ToString();
					// The date placeholders are filled from the rule's 'Received' condition
					// properties. A missing date (DateTime.MinValue) replaces its placeholder with
					// an empty string rather than leaving it in place.
					rstRuleAction = DataMethods.grsGetDBRecordset(oClientInfo, "ConditionName,ConditionProp", "tdMailRuleConditionProperties", sWhere);
					DateTime dtFrom = DateTime.MinValue;
					DateTime dtTo = DateTime.MinValue;
					while (!rstRuleAction.EOF)
					{
						switch (rstRuleAction["ConditionName"].sValue)
						{
							case "ReceivedFrom":
								dtFrom = rstRuleAction["ConditionProp"].dtValue;
								break;

							case "ReceivedTo":
								dtTo = rstRuleAction["ConditionProp"].dtValue;
								break;
						}
						rstRuleAction.MoveNext();
					}

					if (dtFrom > DateTime.MinValue)
					{
						sSignature = StringFunctions.Replace(sSignature, "$FromDate$", dtFrom.ToShortDateString(), false);
						sRemark = StringFunctions.Replace(sRemark, "$FromDate$", dtFrom.ToShortDateString(), false);
					}
					else
					{
						sSignature = StringFunctions.Replace(sSignature, "$FromDate$", string.Empty, false);
						sRemark = StringFunctions.Replace(sRemark, "$FromDate$", string.Empty, false);
					}

					if (dtTo > DateTime.MinValue)
					{
						sSignature = StringFunctions.Replace(sSignature, "$ToDate$", dtTo.ToShortDateString(), false);
						sRemark = StringFunctions.Replace(sRemark, "$ToDate$", dtTo.ToShortDateString(), false);
					}
					else
					{
						sSignature = StringFunctions.Replace(sSignature, "$ToDate$", string.Empty, false);
						sRemark = StringFunctions.Replace(sRemark, "$ToDate$", string.Empty, false);
					}

				}
				if (string.IsNullOrWhiteSpace(sRemark))
				{
					sRemark = Dictionary.gsTranslate(oClientInfo, "Abwesenheitsnotiz");
				}
				// The final body is the template text followed by the separately loaded plain
				// signature, which is empty when it was skipped above.
				sFormat = sSignature + sSignaturePlain;

				//Sende Mail

				int lMailID = 0;
				// The resolved sender goes in the first address position and the original sender
				// (oFrom) is the recipient, matching the order the forward action uses. Format 0
				// is the same value the forward action passes for HTML bodies.
				if (MailTools.gbSaveMail(oClientInfo, ref lMailID, ref lOutboxFolder, sTo, oFrom.sAddress, "", "", sRemark, sFormat, 0, true, "", "", "", "", sDocs))
				{
					//Eintrag in Log-Tabelle
					sWhere = "INSERT tdMailRuleAutoAnswerLog(MailRuleID,SendDate,EMail) VALUES($1$,$2$,$3$)";
					// The log row is written only after a successful save, so a failed send does
					// not block a retry on the next matching mail.
					sWhere = StringFunctions.Replace(sWhere, "$1$", lMailRuleID, true);
					sWhere = StringFunctions.Replace(sWhere, "$2$", DataTools.gsDate2Sql(DateTime.Today), true);
					sWhere = StringFunctions.Replace(sWhere, "$3$", DataTools.gsStr2Sql(oMail.sFrom), true);
					DataMethods2.glDBExecute(oClientInfo, sWhere);
				}
				else
				{
					// A failed save returns false so that the rule processing sees the failure.
					oClientInfo.LogSysEvent("ActionAutoReply:  Fehler bei gbSaveMail:" + oClientInfo.oErrors.sErrText(), wfEnumEventLogEntryTypes.Warning);
					return false;
				}

				return true;
			}
		}
		/// <summary>
		/// Returns the mail address associated with a folder, or null. A top-level folder (no main
		/// folder) prefers its EMail property and falls back to User. A subfolder reads its main
		/// folder's User first and then its EMail. Any result without '@' is discarded, so a plain
		/// account name never becomes a sender address.
		/// </summary>
		private string msGetFolderEMail(ClientInfo oClientInfo, int lFolderID)
		{
			string sMail = null;
			int lMainFolder = FolderFunctions.glGetMainFolder(oClientInfo, lFolderID);
			if (lMainFolder == 0)
			{
				sMail = FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "EMail");
				//Make sure that an E-mail-looking exchange user is only retrieved if no email is configured.
				if (sMail.bIsNullOrEmpty() || !sMail.Contains("@"))
				{
					sMail = FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "User");
				}
			}
			else
			{
				//Make sure that an E-mail-looking account name is only retrieved if no user is configured.
				sMail = FolderFunctions.gsGetMailFolderProperty(oClientInfo, lMainFolder, "User");
				if (sMail.bIsNullOrEmpty() || !sMail.Contains("@"))
				{
					sMail = FolderFunctions.gsGetMailFolderProperty(oClientInfo, lMainFolder, "EMail");
				}
			}

			//sMail ist keine Mailadresse (z.B. nur ein Benutzername des Kontos)? -> verwerfen
			if (!sMail.Contains("@"))
				sMail = null;

			return sMail;
		}
		private bool mbActionForward(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailActionName)
		{
			Recordset rstRuleAction;
			string sTo = "";
			string sBody;
			int lSaveFolderID = 0;
			bool bFolderEMailAsSender = false;
			string sFWHeader = "";

			string sFWHeaderXMLFile;
			// Renders the original mail's header as HTML from a dialog definition in print mode.
			// The "Print" suffix on every field name keeps these fields distinct within the
			// forwarded body. If the XML file cannot be loaded, the header stays empty and
			// forwarding continues.
			XmlDialog oWOXmlObj = new XmlDialog();
			sFWHeaderXMLFile = oClientInfo.sAppPath + @"\IE50\Mail\MailEditor\MailEditorHeaderRulePrint.xml";
			if (oWOXmlObj.bInit(oClientInfo, sFWHeaderXMLFile))
			{
				oWOXmlObj.sValues = MailTools.gsGetMailHeaderValues(oClientInfo, oMail, "Print", false);
				oWOXmlObj.bPrintMode = true;
				foreach (XmlDialogRow oRow in oWOXmlObj.Rows)
				{
					foreach (XmlDialogField oField in oRow.Fields)
					{
						oField.oMember.set_Prop("Name", oField.oMember.get_sProp("Name", "") + "Print");
					}
				}
				sFWHeader = oWOXmlObj.sHTML();
			}


			rstRuleAction = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailRuleActionProperties", "MailRuleID=" + lMailRuleID.ToString() + " AND MailActionName=" + DataTools.gsStr2Sql(sMailActionName));

			while (!rstRuleAction.EOF)
			{
				switch (rstRuleAction["ActionName"].sValue)
				{
					case "TargetEMail":
						sTo = rstRuleAction["ActionProp"].sValue;
						break;

					case "SaveFolderID":
						lSaveFolderID = rstRuleAction["ActionProp"].lValue;
						break;

					case "UseFolderEMailAsSender":
						bFolderEMailAsSender = rstRuleAction["ActionProp"].bValue;
						break;
				}

				rstRuleAction.MoveNext();
			}

			// With UseFolderEMailAsSender, the folder's address is the sender; if it is off or the
			// folder has no usable address, the original sender's address is used instead.
			string sTargetFolderEMail = null;
			if (bFolderEMailAsSender)
			{
				sTargetFolderEMail = msGetFolderEMail(oClientInfo, oMail.lFolderID);
			}
			if (sTargetFolderEMail.bIsNullOrEmpty())
				sTargetFolderEMail = oMail.oFrom.sAddress;

            // Without a TargetEMail property nothing is forwarded, yet the action still reports
            // success.
            if (sTo.bIsNotNullOrEmpty())
			{
				string sRemark = "";
				string sRemarkPlain = "";

				// The HTML body is preferred and saved with format 0. Only when it is empty is the
				// plain-text body used, with format 1 and the plain answer text.
				sBody = oMail.sContentBody("text/html");

				if (sBody.bIsNotNullOrEmpty())
				{
					MailTools.gbGetAnswer(oClientInfo, "", sFWHeader, sBody, "", ref sRemark, ref sRemarkPlain);

					string sForwardPrefix = Dictionary.gsTranslate(oClientInfo, "WG:");
					// Avoids a doubled prefix. Example: with the translated prefix "WG:", a
					// subject already starting with "WG:" is kept as it is, while "Offer" becomes
					// "WG:Offer".
					if (StringFunctions.Left(oMail.sSubject, sForwardPrefix.Length) == sForwardPrefix)
						sForwardPrefix = "";

					int lNewMailID = 0;
					// lSaveFolderID comes from the rule and is passed by reference. The original
					// mail's documents, priority and ID are passed along with the new mail.
					if (!MailTools.gbSaveMail(oClientInfo, ref lNewMailID, ref lSaveFolderID, sTargetFolderEMail, sTo, "", "", sForwardPrefix + oMail.sSubject, sRemark, 0, true, "", "", "", "", oMail.sDocumentIDs, oMail.lPriority, 0, 0, default(wfEnumMailPermission), "", 0, false, false, false, false, 2, oMail.lMailID))
					{
						oClientInfo.LogSysEvent("ActionForward:  Fehler bei gbSaveMail:" + oClientInfo.oErrors.sErrText(), wfEnumEventLogEntryTypes.Warning);
						return false;
					}
				}
				else
				{
					sBody = oMail.sContentBody("text/plain");

					MailTools.gbGetAnswer(oClientInfo, "", sFWHeader, "", sBody, ref sRemark, ref sRemarkPlain);

					string sForwardPrefix = Dictionary.gsTranslate(oClientInfo, "WG:");
					if (StringFunctions.Left(oMail.sSubject, sForwardPrefix.Length) == sForwardPrefix)
						sForwardPrefix = "";

					int lNewMailID = 0;
					if (!MailTools.gbSaveMail(oClientInfo, ref lNewMailID, ref lSaveFolderID, sTargetFolderEMail, sTo, "", "", sForwardPrefix + oMail.sSubject, sRemarkPlain, 1, true, "", "", "", "", oMail.sDocumentIDs, oMail.lPriority, 0, 0, default(wfEnumMailPermission), "", 0, false, false, false, false, 2, oMail.lMailID))
					{
						oClientInfo.LogSysEvent("ActionForward:  Fehler bei gbSaveMail:" + oClientInfo.oErrors.sErrText(), wfEnumEventLogEntryTypes.Warning);
						return false;
					}
				}
			}

			return true;
		}
		private bool mbActionImportAttachment(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailActionName)
		{
			try
			{
				// Only the "GoogleKeywordReport" reason triggers an import. Any other or missing
				// reason, and any exception (which is only logged), ends with true.
				string sImportReason = DataMethods.gsGetDBValue(oClientInfo, "ActionProp", "tdMailRuleActionProperties", "MailRuleID=" + lMailRuleID.ToString() + " AND MailActionName=" + DataTools.gsStr2Sql(sMailActionName) +" AND ActionName='ImportReason'", "");

				switch (sImportReason)
				{
					case "GoogleKeywordReport":
						return GoogleImport.gbImportGoogleKeywordReport(oClientInfo, oMail);
				}
			}
			catch (Exception exc)
			{
				oClientInfo.LogSysEvent("Rule GoogleKeywordReport:" + exc.Message);
			}

			return true;
		}
	}
	#endregion

	#region ## PasswordDencrypt ##
	/// <summary>
	/// Methoden zum Passwort dencrypten.
	/// </summary>
	public class PasswordDencrypt : PasswordHandler
	{
		/// <summary>
		/// Adds no members of its own; all behaviour comes from PasswordHandler.
		/// </summary>
		public PasswordDencrypt() { }
	}
	#endregion

	#region ## RuleCheckCondition ##
	/// <summary>
	/// MailRuleCheckCondition
	/// </summary>
	public class RuleCheckCondition : ISysEvents2
	{
		#region ## ISysEvents2 ##

		/// <summary>
		/// Handles only events published by "Mail". sParams is converted to an int, but the rule
		/// IDs used below come from tdMailRules.
		/// </summary>
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			int lMailRuleID = DataTypeFunctions.glCInt(sParams);

			EMail oMail = (EMail)oParam;

			if (sPublisher != "Mail")
				return;

			Recordset rstMailRule;
			Recordset rstMailConditions;
			Recordset rstCondition;

			IMailRuleCondition oRule = null;

			string sOnMethod;
			// Maps the event to the rule column that must be -1 for a rule to react; any other
			// event name ends processing without touching rules.
			switch (sEventName)
			{
				case "SaveInfo":
					sOnMethod = " AND OnSave=-1";
					break;

				case "MoveMail":
					sOnMethod = " AND OnMove=-1";
					break;

				case "ReadMail":
					sOnMethod = " AND OnRead=-1";
					break;

				case "DeleteMail":
					sOnMethod = " AND OnDelete=-1";
					break;

				default:
					//Fall für abgestimmtes Event nicht eingetroffen -> rausspringen
					return;
			}
			int lFolderID = oMail.lFolderID;

			// All rules of the mail's current folder that are enabled for this event are evaluated
			// in turn, each with its own set of active conditions.
			rstMailRule = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailRules", "FolderID=" + lFolderID.ToString() + sOnMethod);
			while (!rstMailRule.EOF)
			{
				bool bMatchAll = false;

				rstMailConditions = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailRuleConditions", "MailRuleID=" + rstMailRule["MailRuleID"].lValue.ToString() + " AND UseCondition=-1");
				while (!rstMailConditions.EOF)
				{
					oRule = null;
					rstCondition = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsMailRuleConditions", "MailRuleConditionName=" + DataTools.gsStr2Sql(rstMailConditions["MailConditionName"].sValue));

					// The condition handler is created from the class names stored in
					// tsMailRuleConditions. An unknown or uncreatable condition is only logged and
					// skipped, without changing bMatchAll for that rule.
					if (!rstCondition.EOF)
						oRule = (IMailRuleCondition)BasicFunctions.CreateObject(rstCondition["BusinessTask"].sValue, rstCondition["BusinessTaskFullName"].sValue);
					else
						oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "Regelbedingung unbekannt:") + rstMailConditions["MailConditionName"].sValue);

					if (oRule != null)
					{
						if (oRule.gbMatchRule(oClientInfo, rstMailRule["MailRuleID"].lValue, rstMailConditions["MailConditionName"].sValue, oMail))
						{
							// For an any-condition rule, the first match runs the rule's actions,
							// and the loop stops once gbRunRules succeeds. If it returns false,
							// later matching conditions run the actions again.
							if (rstMailRule["AllConditions"].bValue == false)
							{
								if (RuleFunctions.gbRunRules(oClientInfo, rstMailRule["MailRuleID"].lValue, oMail))
								{
									//Eine zutreffende Bedingung genügt, Regel ausgeführt -> Raus springen
									break;
								}
							}
							else
								//Bedingung trifft zu -> nächste Bedingung prüfen
								bMatchAll = true;
						}
						else
						{
							// For an all-conditions rule, the first failing condition resets
							// bMatchAll and stops checking; otherwise each match keeps it true.
							if (rstMailRule["AllConditions"].bValue == true)
							{
								//Regel soll nur ausgeführt werden, wenn die Regel komplett zutrifft, nicht angewendet -> Raus springen
								bMatchAll = false;
								break;
							}
						}
					}
					else
						oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "Regelbedingung kann nicht erzeugt:") + rstMailConditions["MailConditionName"].sValue);

					rstMailConditions.MoveNext();
				}

				// The actions run only for all-conditions rules whose checked conditions all
				// matched. A rule with no active conditions never sets bMatchAll and so never runs
				// here. The result of gbRunRules is ignored.
				if (rstMailRule["AllConditions"].bValue & bMatchAll)
				{
					//Alle Regeln waren anwendbar -> Regeln anwenden
					if (RuleFunctions.gbRunRules(oClientInfo, rstMailRule["MailRuleID"].lValue, oMail))
					{
					}
				}
				rstMailRule.MoveNext();
			}
		}

		/// <summary>
		/// Only the after-event is used; the before and info hooks do nothing and never cancel the
		/// event.
		/// </summary>
		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg) { }

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg) { }

		#endregion
	}
	#endregion
}
