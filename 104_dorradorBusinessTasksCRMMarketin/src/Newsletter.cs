/*
 * Builds the per-recipient send journal for a newsletter emission and records how recipients react
 * to it. gbFillNewEmissionJournal fills tdNewsletterJournal from target groups and listed
 * receivers, then sets each row's contact, email address and send state. gsInsertTrackingLinks
 * rewrites the outgoing HTML so that an invisible image and each link point at a tracking page,
 * passing an encrypted, semicolon-separated parameter string. gbHandleNewsLetterTracking decrypts
 * that string, logs in to the named database and passes the request to the open or click handler.
 * Those handlers mark the journal row and may add a marketing score or a sales contact. The field
 * order and the key name used for encryption and decryption must stay the same on both sides.
 */
using System;
using dorrador;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.CRM.Sales;

namespace dorrador.BusinessTasks.CRM.Marketing
{
	// ===========================================================================
	//
	//!wfdoc
	//!sdesc Newsletter related functions.
	//
	// ===========================================================================
	public class Newsletter
	// ===========================================================================
	{
		// ---------------------------------------------------------------------------
		//!wfdoc
		//!serr Only false if error in fill process.
		//!sdesc Fill the newsletter emission journal with all receivers.
		//!args
		//!	arg <p>oClientInfo</p>  <d>(ClientInfo) Info about client.</d>
		//!	arg <p>lEmissionID</p>  <d>(integer) Emission for which to fill the journal.</d>
		//!return <d>(boolean) false if error in filling.</d>
		//!example
		//!  if (!Newsletter.gbFillNewEmissionJournal(oClientInfo, lEmissionID))
		//!    return;
		// ---------------------------------------------------------------------------
		public static bool gbFillNewEmissionJournal(ClientInfo oClientInfo, int lEmissionID)
		// ---------------------------------------------------------------------------
		{
			// Removes any earlier journal rows for this emission first, so calling the method
			// again rebuilds the journal instead of adding to it.
			DataMethods2.glDBDelete(oClientInfo, "tdNewsletterJournal", "EmissionID=" + lEmissionID);
			string sSql, sTables, sTableClause;

			// Finds the newsletter that owns the emission, or 0 if the emission row is missing;
			// with 0, no target groups or receivers match and the later steps find nothing to
			// change.
			int lNewsletterID = DataMethods.glGetDBValue(oClientInfo,
				"NewsletterID", "tdNewsletterEmissions", "EmissionID=" + lEmissionID,
				0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			sTableClause = "";
			sTables = "";
			string sJoins = "";
			int lTargetGroupID;
			// Each target group of the newsletter adds its own INSERT, so one address can qualify
			// through several groups; the NOT EXISTS clause built below keeps it to one row per
			// address and contact.
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, 
				"TargetGroupID", "tdNewsletterTargetGroups", "NewsletterID=" + lNewsletterID);
			while (!rs.EOF)
			{
				sTableClause = "";
				sTables = "";
				sJoins = "";
				lTargetGroupID = rs[0].lValue;
				// Fills the WHERE condition, the extra FROM tables and a ContactID expression
				// (sJoins) for this target group; the three strings are reset above so that one
				// group's values never leak into the next.
				TargetsAssignments.gGetTargetClause(oClientInfo, Convert.ToString(lTargetGroupID), 
					ref sTableClause, ref sTables, false, false, ref sJoins);
				// When the target query joins tdContacts, duplicates are checked per contact (a
				// missing contact counts as 0); otherwise only the address row with ContactID 0 is
				// checked.
				string sContactNullClause;
				//if contacts are searched, we insert for each contact, we have to 
				//look for contactid 0 in journal, if we look not only our query tables, but
				//also journal table is not neccessary etc.
				if (StringFunctions.InStr(-1, sTables, "tdContacts", false) != 0)
					sContactNullClause = "NOT EXISTS(SELECT * FROM tdNewsletterJournal ns " + 
						" WHERE ns.AddressID=tdAddresses.AddressID " + 
						"   AND ns.ContactID=ISNULL(dbo.tdContacts.ContactID,0) " +
						"   AND ns.EmissionID=" + lEmissionID + ")";
				else
					sContactNullClause = "NOT EXISTS(SELECT * FROM tdNewsletterJournal ns " + 
						" WHERE ns.AddressID=tdAddresses.AddressID " + 
						"   AND ns.ContactID=0 " +
						"   AND ns.EmissionID=" + lEmissionID + ")";
				// The parentheses keep any OR in the target clause from binding to the AND that
				// gsClauseAnd adds in front of the duplicate check.
				if (Extensions.bIsNotNullOrEmpty(sTableClause))
					sTableClause=("(" + sTableClause + ")");
				// sJoins is placed in the SELECT list as the ContactID value, so with no contact
				// expression every inserted row gets ContactID 0.
				if (Extensions.bIsNullOrEmpty(sJoins))
					sJoins=("0");
				// The email is inserted as the placeholder '-' and filled in by later updates;
				// rows that still hold '-' at the end are marked as having no email.
				sSql="INSERT INTO tdNewsletterJournal(EmissionID,AddressID,ContactID,EMail,SalesContactID) " + 
					" SELECT DISTINCT " + lEmissionID + ",tdAddresses.AddressID," + sJoins + ",'-',0 " + 
					" FROM tdAddresses " + sTables + " WHERE " +
					DataTools.gsClauseAnd(sTableClause, sContactNullClause);
				// Runs once for each target group, so the later groups see the rows that the
				// earlier ones inserted.
				DataMethods2.glDBExecute(oClientInfo, sSql);
				rs.MoveNext();
			}
			//insert all already defined receivers
			sSql = "INSERT INTO tdNewsletterJournal(EmissionID,AddressID,ContactID,EMail,SalesContactID) " +
				" SELECT " + lEmissionID + ",nr.AddressID,nr.ContactID,'-',0 " +
				" FROM tdNewsletterReceivers nr " +
				"   INNER JOIN tdAddresses as a on a.AddressID=nr.AddressID " + 
				"   left JOIN tdContacts as c on c.AddressID=nr.AddressID and c.ContactID=nr.ContactID " + 
				" WHERE NewsletterID=" + lNewsletterID + 
				"   AND a.InActive=0 " + 
				"   AND (c.InActive=0 or c.InActive is null) " + 
				"   AND NOT EXISTS(SELECT * FROM tdNewsletterJournal ns" + 
				" WHERE ns.AddressID=nr.AddressID " + 
				"   AND ns.ContactID=nr.ContactID " +
				"   AND ns.EmissionID=" + lEmissionID + ")";
			// Adds receivers listed directly for the newsletter, but only for active addresses
			// whose contact is active or not found, and skips pairs already inserted from a target
			// group.
			DataMethods2.glDBExecute(oClientInfo, sSql);
			// NewsletterContactType decides how rows with ContactID 0 get a contact: 1 uses the
			// address's main contact, 2 uses a contact of a configured group, and any other value
			// leaves them at 0.
			int lNewsletterContactType = DataMethods.glGetDBValue(oClientInfo, 
				"NewsletterContactType", "tdNewsletter", "NewsletterID=" + lNewsletterID,
				0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			//if ContactType is defined, manipulate all addresses that have no contact defined
			if (lNewsletterContactType == 1)
			{
				// Only contacts with an email are chosen, and the NOT EXISTS check keeps a contact
				// that is already in this emission from being assigned a second time.
				sSql = "UPDATE tdNewsletterJournal SET ContactID = tdContacts.ContactID " +
					" FROM tdNewsletterJournal INNER JOIN tdContacts " +
					" ON tdNewsletterJournal.AddressID=tdContacts.AddressID " +
					" AND tdContacts.MainContact<>0 " +
					" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
					"   AND tdContacts.EMail IS NOT NULL " +
					"   AND tdNewsletterJournal.ContactID=0 " +
					"   AND NOT EXISTS(SELECT ContactID FROM tdNewsletterJournal n2 " + 
					" WHERE n2.EmissionID=" + lEmissionID + 
					"   AND n2.ContactID=tdContacts.ContactID " +
					"   AND n2.AddressID=tdContacts.AddressID)";
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}
			else if (lNewsletterContactType == 2)
			{
				string sNewsletterContactGroup;
				// The group name is read as text and quoted with gsStr2Sql because it is placed
				// straight into the join condition.
				sNewsletterContactGroup = DataMethods.gsGetDBValue(oClientInfo,
					"NewsletterContactGroup", "tdNewsletter", "NewsletterID=" + lNewsletterID,
					"", PublicEnums.wfEnumDataSources.wfDataSourceData);
				// Same as the main-contact update, but the join picks contacts of the configured
				// group instead of the main contact.
				sSql = "UPDATE tdNewsletterJournal SET ContactID = tdContacts.ContactID " +
					" FROM tdNewsletterJournal INNER JOIN tdContacts " +
					" ON tdNewsletterJournal.AddressID=tdContacts.AddressID " +
					" AND tdContacts.ContactGroup=" + DataTools.gsStr2Sql(sNewsletterContactGroup) +
					" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
					"   AND tdContacts.EMail IS NOT NULL " +
					"   AND tdNewsletterJournal.ContactID=0 " +
					"   AND NOT EXISTS(SELECT ContactID FROM tdNewsletterJournal n2 " + 
					" WHERE n2.EmissionID=" + lEmissionID + 
					"   AND n2.ContactID=tdContacts.ContactID " +
					"   AND n2.AddressID=tdContacts.AddressID)";
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}

			// Gives every row the address email first; the contact update that follows runs later
			// so that, where both exist, the contact's email wins.
			sSql = "UPDATE tdNewsletterJournal SET EMail = tdAddresses.Email " +
				" FROM tdNewsletterJournal INNER JOIN tdAddresses " +
				" ON tdNewsletterJournal.AddressID=tdAddresses.AddressID " +
				" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
				"   AND tdAddresses.EMail IS NOT NULL";
			DataMethods2.glDBExecute(oClientInfo, sSql);

			// Only rows with a real contact are changed here, so rows with ContactID 0 keep the
			// address email from the previous step.
			sSql = "UPDATE tdNewsletterJournal SET EMail = tdContacts.Email " +
				" FROM tdNewsletterJournal INNER JOIN tdContacts " +
				" ON tdNewsletterJournal.ContactID=tdContacts.ContactID " +
				" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
				"   AND tdContacts.EMail IS NOT NULL " +
				"  AND tdNewsletterJournal.ContactID<>0";
			DataMethods2.glDBExecute(oClientInfo, sSql);
			
			//entries without email will not be handled and receive a special state error
			DataMethods2.glDBUpdate(oClientInfo, "tdNewsletterJournal", "SendState=4", 
				"EMail='-' AND EmissionID=" + lEmissionID);
			
			// Rows whose address has NoNewsletters=-1 or registration state 2 get SendState 6;
			// this runs after the SendState 4 update and therefore overrides it for such rows.
			sSql = "UPDATE tdNewsletterJournal SET SendState = 6 " +
				" FROM tdNewsletterJournal INNER JOIN tdAddresses " +
				" ON tdNewsletterJournal.AddressID=tdAddresses.AddressID " +
				" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
				"   AND (tdAddresses.NoNewsletters=-1 OR tdAddresses.NewsletterRegistrationState = 2 )";
			DataMethods2.glDBExecute(oClientInfo, sSql);

			// The same rule on contact level: the join matches both AddressID and ContactID, so
			// only the row for that exact contact is changed.
			sSql = "UPDATE tdNewsletterJournal SET SendState = 6 " +
				" FROM tdNewsletterJournal INNER JOIN tdContacts " +
				" ON tdNewsletterJournal.AddressID=tdContacts.AddressID and tdNewsletterJournal.ContactID=tdContacts.ContactID " +
				" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
				"   AND (tdContacts.NoNewsletters=-1 OR tdContacts.NewsletterRegistrationState = 2)";
			DataMethods2.glDBExecute(oClientInfo, sSql);

			//optin / optout if user set general property
			if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "NewsletterNoNewsletterRegFilter", false))
			{
				//normal addresses
				sSql = "UPDATE tdNewsletterJournal SET SendState = 6 " +
					" FROM tdNewsletterJournal " +
					"   INNER JOIN tdAddresses ON tdNewsletterJournal.AddressID=tdAddresses.AddressID" +
					" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
					"   AND tdNewsletterJournal.ContactID=0 " +
					"   AND tdAddresses.NewsletterRegistrationState = 0";
				// Unless the general property NewsletterNoNewsletterRegFilter is set, rows without
				// a contact are set to SendState 6 when their address has registration state 0.
				DataMethods2.glDBExecute(oClientInfo, sSql);

				//one contact
				sSql = "UPDATE tdNewsletterJournal SET SendState = 6 " +
					" FROM tdNewsletterJournal " +
					"   INNER JOIN tdAddresses ON tdNewsletterJournal.AddressID=tdAddresses.AddressID" +
					"   INNER JOIN tdContacts ON tdNewsletterJournal.AddressID=tdContacts.AddressID and tdNewsletterJournal.ContactID=tdContacts.ContactID " +
					" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
					"   AND (tdAddresses.NewsletterRegistrationState = 0 AND tdContacts.NewsletterRegistrationState<>1 )";
					// A row for a contact is set to 6 when its address has state 0 and the
					// contact's own state is not 1, so a contact state of 1 still allows sending
					// from such an address.
					DataMethods2.glDBExecute(oClientInfo, sSql);

				//all contacts
				sSql = "UPDATE tdNewsletterJournal SET SendState = 6 " +
					" FROM tdNewsletterJournal INNER JOIN tdContacts " +
					" ON tdNewsletterJournal.AddressID=tdContacts.AddressID and tdNewsletterJournal.ContactID=tdContacts.ContactID " +
					" WHERE tdNewsletterJournal.EmissionID=" + lEmissionID + 
					"   AND (tdContacts.NewsletterRegistrationState = 0)";
				// Any contact row with state 0 is set to 6 no matter what state its address has.
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}
			// Every statement above runs without checking a result, and the method then returns
			// true.
			return true;
		}

		/// <summary>
		/// Returns sText unchanged when the emission has no newsletter, the newsletter row is
		/// missing, or neither open nor click tracking is switched on; otherwise it adds the open
		/// pixel and/or rewrites links.
		/// </summary>
		public static string gsInsertTrackingLinks(ClientInfo oClientInfo, string sText, int lEmissionID, int lAddressID, int lContactID, bool bPreviewMode)
		{
			QueryParams oParams = new QueryParams();
			oParams.AddParam("EmissionID", lEmissionID);
			string sWhere = "EmissionID=@EmissionID";
			int lNewsletterID = DataMethods.glGetDBValuePQ(oClientInfo,
				"NewsletterID", "tdNewsletterEmissions", sWhere, oParams, 
				0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lNewsletterID == 0)
				return sText;
			oParams.AddParam("NewsletterID", lNewsletterID);
			sWhere = "NewsletterID=@NewsletterID";
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo,
				"TrackOpen, TrackClick, TrackLink", "tdNewsletter", sWhere, oParams);
			// Both flags are read from the same recordset, so the checks below use the
			// newsletter's settings as loaded here.
			if (rs.EOF)
				return sText;
			if (!(rs["TrackOpen"].bValue || rs["TrackClick"].bValue))
				return sText;
			string sLink = rs["TrackLink"].sValue;
			if (Extensions.bIsNullOrEmpty(sLink))
			{
				// Without a TrackLink of its own, the newsletter points at
				// services/newsletter.aspx under the application's web root, using http or https
				// as the current request does.
				sLink = SysOptions.get_sWebRootName(oClientInfo.bSSLRequest, oClientInfo.sAppName) + "/services/newsletter.aspx";
			}

			if (rs["TrackOpen"].bValue)
			{
				// The fields are type 1 (open), address, contact, division, emission, preview flag
				// as an integer and database name; the trailing semicolon makes Split produce an
				// eighth, empty part, which the handler's length check needs.
				string sOpenParams = "1;" + lAddressID + ";" + lContactID + ";" + oClientInfo.oClientProperties.lDivisionNr;
				sOpenParams += ";" + lEmissionID + ";" + DataTypeFunctions.glCInt(bPreviewMode) + ";" + oClientInfo.oClientProperties.get_sCurrentDatabase(false) + ";";
				// The encrypted result comes back wrapped in <wfXML> tags, which are removed to
				// keep the URL short; gbHandleNewsLetterTracking adds them back before it
				// decrypts.
				sOpenParams = XmlFunctions.gsXMLEncrypt(sOpenParams, "NEWSLETTER_TRACK_KEY");
				sOpenParams = StringFunctions.Replace(sOpenParams, "<wfXML>", "");
				sOpenParams = StringFunctions.Replace(sOpenParams, "</wfXML>", "");
				string sOpenLink = sLink + "?Params=" + sOpenParams;
				// The image is 1x1 pixel inside a hidden div, so loading it records the open
				// without showing anything.
				sOpenLink = "<div style=\"width:1px;height:1px;overflow:hidden;\"> <img src=\"" + sOpenLink + "\" style=\"width:1px;height:1px;overflow:hidden;\"></div>";
				// The pixel goes just before </body> when the text has one, else it is appended to
				// the end, as for plain fragments.
				if (StringFunctions.InStr(1, sText, "</body>", false) > 0)
				{
					sText = StringFunctions.Replace(sText, "</body>", sOpenLink + "</body>", false);
				}
				else
				{
					sText += sOpenLink;
				}
			}

			if (rs["TrackClick"].bValue)
			{
				// Same seven fields as the open parameters but with type 2; the original link
				// target is appended as the eighth field for each link.
				string sClickParams = "2;" + lAddressID + ";" + lContactID + ";" + oClientInfo.oClientProperties.lDivisionNr;
				sClickParams += ";" + lEmissionID + ";" + DataTypeFunctions.glCInt(bPreviewMode) + ";" + oClientInfo.oClientProperties.get_sCurrentDatabase(false) + ";"; 

				int lPos = 0;
				while (true)
				{
					// InStr works with 1-based positions and returns 0 when nothing is found.
					// Example: in a href="x.htm" the match is at 3, the URL starts at 1-based 9,
					// and the closing quote is found at 14.
					lPos = StringFunctions.InStr(lPos, sText, "href=\"", false);
					if (lPos < 1)
						break;
					int lEndPos = StringFunctions.InStr(lPos + 7, sText, "\"", true);
					if (lEndPos < 1)
						break;
					// Converts to a 0-based Substring: start lPos+5 is 1-based lPos+6, length
					// lEndPos-lPos-6; with the example above that is Substring(8, 5), which gives
					// x.htm.
					string sOrig = sText.Substring(lPos + 5, lEndPos - lPos - 6);
					// Links that contain .css, such as stylesheets, are left as they are.
					if (StringFunctions.InStr(-1, sOrig, ".css", false) < 1)
					{
						// Semicolons inside the URL are masked because the handler splits the
						// decrypted string on ';'; it turns $MFSEMI$ back into ';' after the
						// split.
						string sMasked = StringFunctions.Replace(sOrig, ";", "$MFSEMI$", true);
						string sClickLink = sClickParams + sMasked;
						sClickLink = XmlFunctions.gsXMLEncrypt(sClickLink, "NEWSLETTER_TRACK_KEY");
						sClickLink = StringFunctions.Replace(sClickLink, "<wfXML>", "");
						sClickLink = StringFunctions.Replace(sClickLink, "</wfXML>", "");
						sClickLink = sLink + "?Params=" + sClickLink;
						// Only the first matching href is replaced; the same URL found again later
						// in the text is handled on a later pass of the loop.
						sText = StringFunctions.ReplaceFirst(sText, "href=\"" + sOrig + "\"", "href=\"" + sClickLink + "\"", false);
					}
					// The search goes on after the old closing quote position; since the text was
					// just changed, that position now falls inside or after the rewritten link.
					lPos = lEndPos + 1;
				}
			}
			return sText;
		}

		/// <summary>
		/// Logs in to the given database and division under a fixed web user for today's date;
		/// returns null if the login fails, else the session with sAppName set.
		/// </summary>
		private static ClientInfo moGetClientInfo(string sDataBaseName, int lDivisionNr, string sAppName)
		// ---------------------------------------------------------------------------
		{
			ClientInfo oClient = dorrador.Sys.Main.Tools.goLoginUser("WebShop", "web", sDataBaseName, sAppName, lDivisionNr, DateTime.Today, 0);
			if (oClient == null)
				return null;
			else
			{
				oClient.sAppName = sAppName;
				return oClient;
			}
		}

		/// <summary>
		/// Entry point for the tracking page. It returns false for any parameter string it cannot
		/// use; on success sTargetLink holds the URL to redirect to, or "IMG" for an open request.
		/// </summary>
		public static bool gbHandleNewsLetterTracking(string sParams, string sAppName, ref string sTargetLink)
		{
			string sParamsXML;
			try
			{
				// Any decryption error, such as a tampered or cut-off parameter, ends up in the
				// catch and returns false.
				sParamsXML = XmlFunctions.gsXMLDecrypt("<wfXML>" + sParams + "</wfXML>", "NEWSLETTER_TRACK_KEY");
			}
			catch
			{
				return false;
			}

			// Split always yields at least one element, so sParts[0] is safe to read before the
			// length check below.
			string[] sParts = sParamsXML.Split(new char[] { ';' });
			int lType = DataTypeFunctions.glCInt(sParts[0]);
			if (lType < 1 || lType > 2)
				return false;
			// At least eight parts are needed; the open string's trailing semicolon supplies an
			// empty eighth part.
			if (sParts.Length < 8)
				return false;
			int lAddressID = DataTypeFunctions.glCInt(sParts[1]);
			int lContactID = DataTypeFunctions.glCInt(sParts[2]);
			int lDivID = DataTypeFunctions.glCInt(sParts[3]);
			int lEmissionID = DataTypeFunctions.glCInt(sParts[4]);
			bool bPreview = DataTypeFunctions.gbCBool(sParts[5]);
			string sDBName = sParts[6];
			// For a click this is the original link; any semicolons were masked when the link was
			// built.
			sTargetLink = sParts[7];
			// Line breaks are removed from the target before it is used.
			sTargetLink = StringFunctions.Replace(sTargetLink, "$MFSEMI$", ";", true);
			sTargetLink = sTargetLink.Replace("\n", string.Empty).Replace("\r", string.Empty);

			// Without an address or database name nothing is recorded; an open request still gets
			// "IMG" in sTargetLink even though false is returned.
			if (lAddressID == 0 || Extensions.bIsNullOrEmpty(sDBName))
			{
				if (lType == 1)
					sTargetLink = "IMG";
				return false;

			}
			// Each tracking request opens its own session for the database and division that came
			// in the parameters.
			ClientInfo oClientInfo = moGetClientInfo(sDBName, lDivID, sAppName);
			if (oClientInfo == null)
				return false;
			// An open request always answers with "IMG" instead of a redirect URL.
			if (lType == 1)  //Open
			{
				mHandleNewsletterOpen(oClientInfo, lAddressID, lContactID, lEmissionID);
				sTargetLink = "IMG";
			}
			if (lType == 2)  //Click
			{
				mHandleNewsletterClick(oClientInfo, lAddressID, lContactID, lEmissionID, sTargetLink);
			}
			// The session opened above is logged off after the open or click handler has run.
			ClientLogin.gbLogoff(oClientInfo.sClientID, oClientInfo.sAppName);
			return true;

		}
		// ---------------------------------------------------------------------------
		private static void mHandleNewsletterClick(ClientInfo oClientInfo, int lAddressID, int lContactID, int lNewsletterEmissionID, string sTargetLink) 
		// ---------------------------------------------------------------------------
		{
			// One parameter set is used for the whole method; names added later (LinkURL, LinkID,
			// NewsletterID and others) build on the same object.
			QueryParams oParams = new QueryParams();
			oParams.AddParam("AddressID", lAddressID);
			oParams.AddParam("ContactID", lContactID);
			oParams.AddParam("EmissionID", lNewsletterEmissionID);
			string sWhere = "EmissionID=@EmissionID AND AddressID=@AddressID AND ContactID=@ContactID";

			// Marks the recipient's journal row as clicked; nothing changes if no row matches the
			// emission, address and contact.
			DataMethods2.glDBUpdatePQ(oClientInfo, "tdNewsletterJournal", "ClickState=1", sWhere, oParams);
			// A click on a row not yet marked opened also runs the open handling, so a click
			// counts as an open together with its score and sales contact.
			int lState = DataMethods.glGetDBValuePQ(oClientInfo,
				"OpenState", "tdNewsletterJournal", sWhere, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lState == 0)
				mHandleNewsletterOpen(oClientInfo, lAddressID, lContactID, lNewsletterEmissionID);
			
			// The URL is kept to 500 characters and its query string is cut off, so page.htm?a=1
			// and page.htm?a=2 are stored as one link, page.htm.
			string sTarget = StringFunctions.Left(sTargetLink, 500);
			// The test lPos > 1 keeps a URL that begins with '?' from being cut down to an empty
			// string.
			int lPos = StringFunctions.InStr(-1, sTarget, "?", true);
			if (lPos > 1)
				sTarget = StringFunctions.Left(sTarget, lPos - 1);
			// The journal row is already marked as clicked before this check, but clicks on .css
			// targets are not added to the link statistics.
			if (StringFunctions.LCase(StringFunctions.Right(sTarget, 4)) == ".css")
				return;

			oParams.AddParam("LinkURL", sTarget);
			sWhere = "EmissionID=@EmissionID AND LinkURL=@LinkURL";
			// Links are kept once per emission and URL; a missing link gets the next record ID and
			// a new row.
			int lLinkID = DataMethods.glGetDBValuePQ(oClientInfo,
				"LinkID", "tdNewsletterJournalLinks", sWhere, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lLinkID == 0)
			{
				lLinkID = RecordID.glGetNextRecordID(oClientInfo, "tdNewsletterJournalLinks");
				oParams.AddParam("LinkID", lLinkID);
				DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdNewsletterJournalLinks(LinkID, EmissionID, LinkURL) " +
					"VALUES(@LinkID,@EmissionID,@LinkURL)", oParams);
			}
			else
			{
				oParams.AddParam("LinkID", lLinkID);
			}

			// Every click adds a new row with the current time, so repeated clicks by one
			// recipient are all counted.
			int lEntryID = RecordID.glGetNextRecordID(oClientInfo, "tdNewsletterJournalLinkClicks");
			oParams.AddParam("EntryID", lEntryID);
			oParams.AddParamDateTime("ClickDate", DateTime.Now);
			DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdNewsletterJournalLinkClicks(EntryID, LinkID, EmissionID, " +
				"AddressID, ContactID, ClickDate) VALUES(@EntryID, @LinkID, @EmissionID, @AddressID, @ContactID, @ClickDate)", oParams);

			sWhere = "EmissionID=@EmissionID";
			// The newsletter settings that follow control scoring and sales contacts; without a
			// newsletter or its row the method stops here.
			int lNewsletterID = DataMethods.glGetDBValuePQ(oClientInfo,
				"NewsletterID", "tdNewsletterEmissions", sWhere, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lNewsletterID == 0)
				return;
			oParams.AddParam("NewsletterID", lNewsletterID);
			sWhere = "NewsletterID=@NewsletterID";
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo,
				"SalesContactClickCreate, SalesContactClickType, SalesContactClickTopic, SalesContactClickResult" +
				", SalesContactClickDesc, NewsletterDesc, MarketingScoreClick",
				"tdNewsletter", sWhere, oParams);
			if (rs.EOF)
				return;
			// A nonzero MarketingScoreClick is added for the address and contact with type 3 each
			// time a click is recorded.
			if (rs["MarketingScoreClick"].cValue != 0)
			{
				MarketingScore.glAddScoreValue(oClientInfo, lAddressID, lContactID, 
					3, lNewsletterEmissionID, rs["MarketingScoreClick"].cValue);
			}

			// A create setting of 0 turns off sales contacts; 1 creates one only if a matching one
			// does not exist yet; any other nonzero value creates one on every click.
			if (rs["SalesContactClickCreate"].lValue == 0)
				return;

			string sDesc = rs["SalesContactClickDesc"].sValue;
			if (Extensions.bIsNullOrEmpty(sDesc))
				sDesc = Dictionary.gsTranslate(oClientInfo, "Newsletter Link Klick");
			// The duplicate check matches address, contact partner, emission, reference type and
			// description, so with setting 1 each recipient gets at most one such contact per
			// description.
			if (rs["SalesContactClickCreate"].lValue == 1)
			{
				oParams.AddParam("ReferenceType", "NewsletterEmissions");
				oParams.AddParam("ContactDesc", sDesc);
				sWhere = "AddressID=@AddressID AND ContactPartner=@ContactID AND ReferenceID=@EmissionID " +
					 " AND ReferenceType=@ReferenceType AND ContactDesc=@ContactDesc";
				if (DataMethods.gbDBExistsPQ(oClientInfo, "AddressID", "tdSalesContacts", sWhere, oParams))
					return;
			}

			// The new sales contact takes type, topic and result from the newsletter, is linked
			// back to the emission and is saved under the logged-in web user.
			SalesContact oContact = new SalesContact();
			oContact.gbNew(oClientInfo);
			oContact.oMember.set_Prop("AddressID", lAddressID);
			oContact.oMember.set_Prop("ContactPartner", lContactID);
			oContact.oMember.set_Prop("ContactDate", DateTime.Now);
			oContact.oMember.set_Prop("ContactType", rs["SalesContactClickType"].lValue);
			oContact.oMember.set_Prop("ContactTopic", rs["SalesContactClickTopic"].lValue);
			oContact.oMember.set_Prop("ContactResult", rs["SalesContactClickResult"].lValue);
			// The description is cut to 100 characters when it is stored.
			oContact.oMember.set_Prop("ContactDesc", StringFunctions.Left(sDesc, 100));
			oContact.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
			oContact.oMember.set_Prop("ReferenceID", lNewsletterEmissionID);
			oContact.oMember.set_Prop("ReferenceType", "NewsletterEmissions");
			oContact.glSave(oClientInfo);
		}
		// ---------------------------------------------------------------------------
		private static void mHandleNewsletterOpen(ClientInfo oClientInfo, int lAddressID, int lContactID, int lNewsletterEmissionID) 
		// ---------------------------------------------------------------------------
		{
			// Mirrors the click handler with the Open columns, but records no link statistics.
			QueryParams oParams = new QueryParams();
			oParams.AddParam("AddressID", lAddressID);
			oParams.AddParam("ContactID", lContactID);
			oParams.AddParam("EmissionID", lNewsletterEmissionID);
			string sWhere = "EmissionID=@EmissionID AND AddressID=@AddressID AND ContactID=@ContactID";

			// Sets OpenState=1 on every call; the click handler reads this flag to decide whether
			// to run this method as well.
			DataMethods2.glDBUpdatePQ(oClientInfo, "tdNewsletterJournal", "OpenState=1", sWhere, oParams);
			sWhere = "EmissionID=@EmissionID";
			int lNewsletterID = DataMethods.glGetDBValuePQ(oClientInfo,
				"NewsletterID", "tdNewsletterEmissions", sWhere, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lNewsletterID == 0)
				return;
			oParams.AddParam("NewsletterID", lNewsletterID);
			sWhere = "NewsletterID=@NewsletterID";
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo,
				"SalesContactOpenCreate, SalesContactOpenType, SalesContactOpenTopic, SalesContactOpenResult" +
				", SalesContactOpenDesc, NewsletterDesc, MarketingScoreOpen",
				"tdNewsletter", sWhere, oParams);
			if (rs.EOF)
				return;
			// A nonzero MarketingScoreOpen is added with type 2 every time this runs, including
			// when a click calls it for a row that was not yet opened.
			if (rs["MarketingScoreOpen"].cValue != 0)
			{
				MarketingScore.glAddScoreValue(oClientInfo, lAddressID, lContactID,
					2, lNewsletterEmissionID, rs["MarketingScoreOpen"].cValue);
			}

            // The create setting works as in the click handler: 0 stops here, 1 prevents a second
            // matching contact, and other values always create one.
            if (rs["SalesContactOpenCreate"].lValue == 0)
				return;

			string sDesc = rs["SalesContactOpenDesc"].sValue;
			if (Extensions.bIsNullOrEmpty(sDesc))
				sDesc = Dictionary.gsTranslate(oClientInfo, "Newsletter geöffnet");
			// The duplicate check uses the same reference type as the contact saved below, so a
			// contact created in an earlier call is found here.
			if (rs["SalesContactOpenCreate"].lValue == 1)
			{
				oParams.AddParam("ReferenceType", "NewsletterEmissions");
				oParams.AddParam("ContactDesc", sDesc);
				sWhere = "AddressID=@AddressID AND ContactPartner=@ContactID AND ReferenceID=@EmissionID " + 
					 " AND ReferenceType=@ReferenceType AND ContactDesc=@ContactDesc";
				if (DataMethods.gbDBExistsPQ(oClientInfo, "AddressID", "tdSalesContacts", sWhere, oParams))
					return;
			}
			
			SalesContact oContact = new SalesContact();
			oContact.gbNew(oClientInfo);
			oContact.oMember.set_Prop("AddressID", lAddressID);
			oContact.oMember.set_Prop("ContactPartner", lContactID);
			oContact.oMember.set_Prop("ContactDate", DateTime.Now);
			oContact.oMember.set_Prop("ContactType", rs["SalesContactOpenType"].lValue);
			oContact.oMember.set_Prop("ContactTopic", rs["SalesContactOpenTopic"].lValue);
			oContact.oMember.set_Prop("ContactResult", rs["SalesContactOpenResult"].lValue);
			oContact.oMember.set_Prop("ContactDesc", StringFunctions.Left(sDesc, 100));
			oContact.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
			oContact.oMember.set_Prop("ReferenceID", lNewsletterEmissionID);
			oContact.oMember.set_Prop("ReferenceType", "NewsletterEmissions");
			oContact.glSave(oClientInfo);

		}
	}
}
