/*
 * Creates marketing activities for a target group, sends serial e-mails and fills text
 * placeholders with data for one address or contact. glSetNewActivity and glSetNewSerialEMails2
 * each write one tdMarketingActivities row under a fresh ID. They then turn the target group into
 * recipient rows through TargetsAssignments.gGetTargetClause and store each recipient in
 * tdMarketingActivityAddresses. Per recipient, glSetNewActivity can create a sales contact, while
 * glSetNewSerialEMails2 hands off to gSendMail2. gSendMail2 resolves the address, fills
 * placeholders through gsSetPlaceholders, msReplaceOnePlaceHolder and msGetDefaultValue, stores
 * the mail and writes a status back to the recipient row. gsWriteSerialLetterSource and
 * gsXMLPlaceholders read the same tsPlaceholders definitions, keeping only rows whose add-in
 * module is available, to build a letter data source or an XML value set.
 */
namespace dorrador.BusinessTasks.CRM.Marketing
{
	using System;
	using System.Text.RegularExpressions;
	using System.Reflection;

	using dorrador.Sys.Main;
	using dorrador.Sys.Data;
	using Extensions = dorrador.Sys.Data.Extensions;
	using dorrador.Sys.Tools;
	using dorrador.Sys.Xml;
	using dorrador.Sys.Document;
	using dorrador.Sys.Email;
	using dorrador.Sys.Permissions;
	using dorrador.BusinessTasks.Base.MailTools;
	using dorrador.BusinessTasks.CRM.Sales;

	// 
	// =============================================================================
	// Module:      CRMMarketing 
	// Class:       Activities.cs
	// -----------------------------------------------------------------------------
	// 
	// Beschreibung: Diese Klasse enthält Methoden zum Anlegen von Serienbriefen
	//                 
	// =============================================================================

	public class Activities
	{
		// 
		// -----------------------------------------------------------------------------
		// 
		public static int glSetNewActivity(ClientInfo oClientInfo, string sParams)
		{
			// Reads activity and optional contact data from the XML in sParams and writes the
			// activity row. It then adds one tdMarketingActivityAddresses row per recipient of the
			// target group. When a contact description is given, each recipient also gets a sales
			// contact, an event enrolment when a CRM event is set, and a link to the given
			// document. Returns the new activity ID.
			string user;
			string datum;
			int serialID;

			// Both start empty and are filled by gGetTargetClause, which supplies the WHERE
			// condition and the JOIN text; an empty sAdrList later means no WHERE is added.
			string sAdrList = "";
			string sAdrJoin = "";
			string sType;
			string sDesc;
			string sTarget;
			string sSQL;

			string sContactDesc;
			string sContactType;
			string sContactTopic;
			string sContactResult;
			string sContactDate;
			int lCRMEvent;
			int lCRMProject;
			// Also filled by gGetTargetClause and placed after AddressID in the SELECT list; the
			// loop below reads a ContactID column from that result, so the list is expected to
			// supply it.
			string sCustomListFields = "";
			int lDocumentID;

			Recordset rs;

			//currentUser ermitteln	
			user = oClientInfo.oClientProperties.sCurrentUser;
			// Buchungsdatum ermitteln (von Globals aus XML Call setzen lassen !)
			datum = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);

			// The ID is drawn before anything is inserted and is reused as ActivityID in every row
			// written below, in each sales contact and as the return value.
			serialID = RecordID.glGetNextRecordID(oClientInfo, "tdMarketingActivities");
			sType = XmlFunctions.gsGetXMLText(sParams, "//Activity//Type", "");
			sDesc = XmlFunctions.gsGetXMLText(sParams, "//Activity//Desc", "");
			sTarget = XmlFunctions.gsGetXMLText(sParams, "//Activity//Target", "");
			// ---------------
			// CrmContact
			// ---------------
			sContactDesc = XmlFunctions.gsGetXMLText(sParams, "//Contact//Desc", "");
			sContactType = XmlFunctions.gsGetXMLText(sParams, "//Contact//Type", "");
			sContactTopic = XmlFunctions.gsGetXMLText(sParams, "//Contact//Topic", "");
			sContactResult = XmlFunctions.gsGetXMLText(sParams, "//Contact//Result", "");
			sContactDate = XmlFunctions.gsGetXMLText(sParams, "//Contact//Date", "");
			// A missing contact date falls back to the booking date string, which gdtCDate
			// converts when the sales contact is created.
			if (sContactDate.bIsNullOrEmpty()) sContactDate = datum;
			// lCRMEvent greater than zero later triggers enrolment, and a non-zero lDocumentID
			// triggers the document link; both are also passed into every sales contact.
			lCRMEvent = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//Contact//CRMEvent", ""));
			lCRMProject = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//Contact//CRMProject", ""));
			lDocumentID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//Contact//DocumentID", ""));


			// The activity date is the booking date, not the contact date, and the target group
			// text is stored as an integer via glCInt.
			sSQL = "INSERT INTO tdMarketingActivities (ActivityID, ActivityType, ActivityDesc, UserName, ActivityDate, TargetGroupID) VALUES ("
				 + serialID.ToString()
				 + "," + DataTools.gsStr2Sql(sType)
				 + "," + DataTools.gsStr2Sql(sDesc)
				 + "," + DataTools.gsStr2Sql(user)
				 + "," + DataTools.gsDate2Sql(datum)
				 + "," + DataTypeFunctions.glCInt(sTarget).ToString()
				 + ")";

			DataMethods2.glDBExecute(oClientInfo, sSQL);

			//Ermitteln der betroffenen Addressen und  Anlegen in tdMarketingActivityAddresses
			//--------------------------------------------------------------------------------
			TargetsAssignments.gGetTargetClause(oClientInfo, sTarget, ref sAdrList, ref sAdrJoin, false, false, ref sCustomListFields);

			// Defaults offered to the event handlers below, which may replace them before
			// enrolment uses them.
			bool target_Participated = true;
			bool target_DontDeleteExistingParticipant = false;

			/*-----------------------------------------------------------------------------------------------*/
			dorrador.Sys.Tools.DynamicObject teilnehmer = new dorrador.Sys.Tools.DynamicObject();
			teilnehmer.set_Prop("ActivityID", serialID);
			teilnehmer.set_Prop("CRMEvent", lCRMEvent);
			teilnehmer.set_Prop("Participated", target_Participated);
			// Custom code can change Participated and set DontDeleteExistingParticipant on the
			// object; both are read back right after the event, with false passed as the fallback
			// when reading.
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CRMMarketingSetNewActivity", "SetReferences", string.Empty, teilnehmer);
			target_Participated = teilnehmer.get_bProp("Participated", false);
			target_DontDeleteExistingParticipant = teilnehmer.get_bProp("DontDeleteExistingParticipant", false);
			/*-----------------------------------------------------------------------------------------------*/

			sSQL = "SELECT DISTINCT tdAddresses.AddressID, " + sCustomListFields + " FROM tdAddresses " + sAdrJoin;
			// Without a target clause the SELECT has no WHERE, so every tdAddresses row reachable
			// through sAdrJoin becomes a recipient.
			if (sAdrList.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + sAdrList;
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			// Each recipient row is first written to tdMarketingActivityAddresses; contact
			// creation and enrolment follow for the same row.
			while (!rs.EOF)
			{
				sSQL = "INSERT INTO tdMarketingActivityAddresses (ActivityID, AddressID, ContactID ) VALUES ("
						+ serialID.ToString()
						+ "," + rs.get_Fields("AddressID").lValue.ToString()
						+ "," + rs.get_Fields("ContactID").lValue.ToString()
						+ ")";

				DataMethods2.glDBExecute(oClientInfo, sSQL);

				// With an empty contact description, only the recipient rows are written and no
				// sales contact, enrolment or document link is created.
				if (Extensions.bIsNotNullOrEmpty(sContactDesc))
				{
					int lNewContactID;

					// Links the contact back to this activity through serialID and passes empty
					// reference ID and type; the returned ID is needed for the document link
					// below.
					lNewContactID = glCreateSalesContact(oClientInfo, rs.get_Fields("AddressID").lValue,
							DataTypeFunctions.glCInt(sContactType),
							DataTypeFunctions.glCInt(sContactTopic),
							sContactDesc,
							DataTypeFunctions.glCInt(sContactResult),
							DataTypeFunctions.gdtCDate(sContactDate),
							serialID, "", "", rs.get_Item("ContactID").lValue
							, lCRMEvent, lCRMProject);

					// Enrolment happens per recipient and uses the participation flags as the
					// event handlers left them.
					if (lCRMEvent > 0)
					{
						EventEnrolment.bEnrole(oClientInfo, lCRMEvent, rs.get_Fields("AddressID").lValue, rs.get_Fields("ContactID").lValue , target_Participated, target_DontDeleteExistingParticipant);
					}

					//Verknüpft die Aktivitäten-Dokumente dieses Kontaktes auch mit den Dokumenten des SalesContact (sonst wir der Serienbrief-Teilnehmer in der Kontaktmaske angezeigt, der Eintrag ist aber ohne Verbindung zu Änhängen)
					if (lDocumentID != 0)
						DocDocumentsT.gbAddDocumentRef(oClientInfo, lDocumentID, lNewContactID, 15);
				}

				rs.MoveNext();
			}

			// The recordset is closed once every recipient has been handled.
			rs.Close();

			return serialID;
		}

		// Neu 10.3.2008 ------------------------------------
		// 
		// -----------------------------------------------------------------------------
		// 

		public static int glSetNewSerialEMails(ClientInfo oClientInfo, string sParams, string sText)
		{
			//Deprecated V2008.3
			return 0;
		}
		// Neu 10.3.2008 ENDE -------------------------------

		// Neu 10.3.2008 ------------------------------------
		// 
		// -----------------------------------------------------------------------------
		// 
		public static int glSetNewSerialEMails2(ClientInfo oClientInfo, string sParams)
		{
			// Reads the form fields from sParams by element name, writes the activity row and one
			// tdMarketingActivityEmails row, and stores the Param block as a memo. Then, per
			// recipient, it localises the subject, text and attachments to the recipient's
			// language and calls gSendMail2. Returns the new activity ID.
			string user;
			string datum;
			int serialID;

			string sAdrList = "";
			string sAdrJoin = "";
			string sType;
			string sDesc;
			string sTarget;
			string sSQL;

			string sContactDesc;
			string sContactType;
			string sContactTopic;
			string sContactResult;
			int lCRMEvent;

			string sCustomListFields = "";

			Recordset rs;


			string sEMailSubject = "";
			string sEMailText = "";
			string sEMailFormat;
			string sEMailImportance;
			string sEMailSender;
			string sEMailToAddress;
			string sDocIDs;
			Recordset rsDocLink;

			// The form XML is loaded once and queried by element name. Each field read directly
			// with .text below needs its element to be present.
			XmlDocument xmlFields = new XmlDocument();

			xmlFields.loadXML(sParams);

			//currentUser ermitteln	
			user = oClientInfo.oClientProperties.sCurrentUser;
			// Buchungsdatum ermitteln (von Globals aus XML Call setzen lassen !)
			datum = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);

			// The same ID serves the activity row, the e-mail row, the memo update and every
			// recipient row.
			serialID = RecordID.glGetNextRecordID(oClientInfo, "tdMarketingActivities");
			sType = xmlFields.selectSingleNode("//*/cboActivityType").text;
			sDesc = xmlFields.selectSingleNode("//*/txtActivityDesc").text;
			sTarget = xmlFields.selectSingleNode("//*/cboMarketingTargetGroup").text;

			// ---------------
			// CrmContact
			// ---------------
			sContactDesc = xmlFields.selectSingleNode("//*/txtContactDesc").text;
			sContactType = xmlFields.selectSingleNode("//*/cboContactType").text;
			sContactTopic = xmlFields.selectSingleNode("//*/cboContactTopic").text;
			sContactResult = xmlFields.selectSingleNode("//*/cboContactResult").text;

			// The CRM event is read but not passed on to gSendMail2 by this method.
			lCRMEvent = DataTypeFunctions.glCInt(xmlFields.selectSingleNode("//*/txtCRMEvent").text);

			//Von: Name der Vorlage
			sEMailSender = xmlFields.selectSingleNode("//*/txtMailTemplateFrom").text;

			sEMailFormat = xmlFields.selectSingleNode("//*/chkEMailFormat").text;
			sEMailImportance = xmlFields.selectSingleNode("//*/cboEMailPriority").text;
			XmlNode tXMLSubject;
			string sEMailText1 = "";

			// The defaults come from elements named after the current user's language, such as the
			// language code itself and MailTemplateSubject followed by that code. They stay in
			// effect when a recipient's language has no element of its own.
			tXMLSubject = xmlFields.selectSingleNode("//*/" + oClientInfo.oClientProperties.sCurrentLanguage);
			if (tXMLSubject != null) sEMailText = tXMLSubject.text;

			tXMLSubject = xmlFields.selectSingleNode("//*/MailTemplateSubject" + oClientInfo.oClientProperties.sCurrentLanguage);
			if (tXMLSubject != null) sEMailSubject = tXMLSubject.text;

			// The Param node is kept as its outer XML, not its text, and is stored in the
			// EMailParam memo below.
			tXMLSubject = xmlFields.selectSingleNode("//*/Param");
			if (tXMLSubject != null) sEMailText1 = tXMLSubject.xml;

			// Checkbox value "-1" becomes format "0", the branch gSendMail2 treats as HTML; any
			// other value becomes "1", plain text.
			if (sEMailFormat == "-1") sEMailFormat = "0"; else sEMailFormat = "1";

			sSQL = "INSERT INTO tdMarketingActivities (ActivityID, ActivityType, ActivityDesc, UserName, ActivityDate, TargetGroupID) VALUES ("
				 + serialID.ToString()
				 + "," + DataTools.gsStr2Sql(sType)
				 + "," + DataTools.gsStr2Sql(sDesc)
				 + "," + DataTools.gsStr2Sql(user)
				 + "," + DataTools.gsDate2Sql(datum)
				 + "," + DataTypeFunctions.glCInt(sTarget).ToString()
				 + ")";

			// The activity row is written first; the e-mail row and recipient rows below refer to
			// it by ActivityID.
			DataMethods2.glDBExecute(oClientInfo, sSQL);

			// The stored subject and text are the current-language defaults; EMailToSend is
			// written as 0 and EMailContactGroup as NULL.
			sSQL = "INSERT INTO tdMarketingActivityEMails (ActivityID, EmailTopic, EmailFormat, EmailPriority, EmailText, EmailSender,EMailToSend,EMailContactGroup) VALUES ("
				 + serialID.ToString()
				 + "," + DataTools.gsStr2Sql(sEMailSubject)
				 + "," + sEMailFormat
				 + "," + DataTypeFunctions.glCInt(sEMailImportance).ToString()
				 + "," + DataTools.gsStr2Sql(sEMailText)
				 + "," + DataTools.gsStr2Sql(sEMailSender)
				 + ",0,NULL)";

			DataMethods2.glDBExecute(oClientInfo, sSQL);

			// The Param XML is written in a separate memo update keyed by ActivityID, after the
			// e-mail row exists.
			DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingActivityEMails", "EMailParam", sEMailText1, "ActivityID=" + serialID.ToString());

			//Ermitteln der betroffenen Addressen und  Anlegen in tdMarketingActivityAddresses
			//--------------------------------------------------------------------------------
			TargetsAssignments.gGetTargetClause(oClientInfo, sTarget, ref sAdrList, ref sAdrJoin, false, false, ref sCustomListFields);

			// Without a target clause this selects every address with a constant ContactID of 0
			// and ignores sAdrJoin and sCustomListFields, unlike glSetNewActivity.
			if (sAdrList.bIsNullOrEmpty())
				sSQL = "SELECT tdAddresses.AddressID, 0 AS ContactID FROM tdAddresses ";
			else
				sSQL = "SELECT DISTINCT tdAddresses.AddressID," + sCustomListFields + " FROM tdAddresses " + sAdrJoin + " WHERE " + sAdrList;

			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			while (!rs.EOF)
			{
				// The recipient row must exist before gSendMail2 runs, because that method updates
				// its EMail and Status columns by AddressID, ActivityID and ContactID.
				sSQL = "INSERT INTO tdMarketingActivityAddresses (ActivityID, AddressID, ContactID ) VALUES ("
						+ serialID.ToString()
						+ "," + rs.get_Item("AddressID").lValue.ToString()
						+ "," + rs.get_Item("ContactID").lValue.ToString()
						+ ")";

				DataMethods2.glDBExecute(oClientInfo, sSQL);


				//Lokaisierung des Mails
				if (rs.get_Item("ContactID").lValue > 0)
					sEMailToAddress = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdContacts", "ContactID=" + rs.get_Item("ContactID").lValue.ToString());
				else
					sEMailToAddress = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdAddresses", "AddressID=" + rs.get_Item("AddressID").lValue.ToString());


				// When no element exists for the recipient's language, the InternalLanguage
				// general property is tried. If that also has none, sEMailText keeps its previous
				// value, from the last recipient that matched or from the current-language
				// default.
				tXMLSubject = xmlFields.selectSingleNode("//*/" + sEMailToAddress);
				if (tXMLSubject == null)
				{
					sEMailToAddress = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage");
					tXMLSubject = xmlFields.selectSingleNode("//*/" + sEMailToAddress);
				}
				if (tXMLSubject != null) sEMailText = tXMLSubject.text;


				// The subject uses the language finally chosen above and likewise keeps the
				// previous subject when no matching element exists.
				tXMLSubject = xmlFields.selectSingleNode("//*/MailTemplateSubject" + sEMailToAddress);
				if (tXMLSubject != null) sEMailSubject = tXMLSubject.text;

				//Suche verlinkte Dateien
				tXMLSubject = xmlFields.selectSingleNode("//*/Attachments");
				// The document list is rebuilt for each recipient because it depends on that
				// recipient's language.
				sDocIDs = "";
				if (tXMLSubject != null)
				{
					// Each DocumentID child is checked against tdDocuments; IDs with no row there
					// are left out.
					foreach (XmlNode tXmlLink in tXMLSubject.selectNodes("DocumentID"))
					{
						rsDocLink = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDocuments", "DocumentID=" + DataTypeFunctions.glCInt(tXmlLink.text).ToString());
						if (rsDocLink.EOF == false)
						{
							// A document is skipped when its ShowLanguage is set and differs from
							// the recipient's language. It is kept when ShowLanguage is empty or
							// equal, giving a comma list such as "12,15".
							if (sEMailToAddress != rsDocLink.get_Item("ShowLanguage").sValue && rsDocLink.get_Item("ShowLanguage").sValue.bIsNotNullOrEmpty()) { }
							else
							{
								if (sDocIDs.bIsNotNullOrEmpty()) sDocIDs = sDocIDs + ",";
								sDocIDs = sDocIDs + tXmlLink.text;
							}
						}
					}
				}


				// Passes the localised subject and text, the contact fields as text and the
				// filtered document IDs; gSendMail2 writes the outcome to the Status column of the
				// row just inserted.
				gSendMail2(oClientInfo, serialID,
					rs.get_Item("AddressID").lValue,
					sEMailSender,
					sEMailSubject,
					sEMailFormat,
					sEMailImportance,
					sEMailText,
					rs.get_Item("ContactID").lValue,
					sContactDesc,
					sContactType,
					sContactTopic,
					sContactResult,
					sDocIDs);

				rs.MoveNext();
			}


			return serialID;
		}
		// Neu 10.3.2008 ENDE -------------------------------


		// Neu 11.3.2008 ------------------------------------
		// 
		// -----------------------------------------------------------------------------
		//
		// Liefert die Datenquelle eines Serienbriefes (Kopfzeile und eine Zeile je Empfänger)
		public static string gsWriteSerialLetterSource(ClientInfo oClientInfo, string sParams, string sID)
		{
			// Builds the data source for a serial letter. Placeholder names come from the Rows
			// element, separated by ";". Types 1 and 3 become SQL columns joined onto the
			// recipients of activity sID; types 2 and -1 are appended to every row through an
			// event or msGetDefaultValue. The result is a header line of translated descriptions
			// followed by one line per recipient, cells separated by ";" and lines by "<BR>".
			string sItemList;
			string[] itemArray;
			int x;
			Recordset rs;
			string sPlaceHolder;
			int lPlaceholderType;
			string sPlaceholderField;
			string sPlaceholderTable;
			string sPlaceholderDesc;
			int lPlaceholderRelTyp;
			string sPlaceholderRelTable;
			string sPlaceholderRelField;
			string sPlaceholderRelFieldValue;
			int lPlaceholderRelFieldValueTyp;
			int lPlaceholderRelDestTyp;
			string sPlaceholderRelDestTable;
			string sPlaceholderRelDestField;
			string sPlaceholderTableClause;

			// Holds the distinct LEFT JOIN clauses in the order first added; they are nested
			// around tdMarketingActivityAddresses after the loop.
			Collection col = new Collection();

			string sKeyField;
			string sRelAlias;
			string sDestAlias;
			string sTemplateParam;
			string sTableStruct;
			string sTableCols;
			string sValue;
			string sHeader;

			string sAllTemplateParam = "";
			string sDefaultPlaceholders = "";
			string[] defaultNames;
			string[] defaultDescs;

			string sResultOrder;
			string sWhere;

			// Appended to only when the final query returns rows.
			FastString fsResult = new FastString();
			string sRow;
			string sCellValue;
			string[] cCols;
			int lCounter;
			bool bGoOn;

			// Slots 1 to 5 hold the 1-based column position of the first column of each type-3
			// pair, and -1 marks a free slot. Slot 0 is unused, so at most five pairs are merged.
			int[] lExcludeCols = new int[6];

			sResultOrder = XmlFunctions.gsGetXMLText(sParams, "//ResultOrder", "");
			// Sortierung darf nur Spaltennamen enthalten
			if (sResultOrder.bIsNotNullOrEmpty() && !Regex.IsMatch(sResultOrder, @"^[A-Za-z0-9_\.,\[\] ]*$"))
				sResultOrder = "";
			// Rows carries the selected placeholder names, e.g. "Name;Street".
			sItemList = XmlFunctions.gsGetXMLText(sParams, "//Rows", "");

			itemArray = StringFunctions.Split(sItemList, ";");
			sTableCols = "";
			sHeader = "";
			lCounter = 0;
			lExcludeCols[1] = -1;
			lExcludeCols[2] = -1;
			lExcludeCols[3] = -1;
			lExcludeCols[4] = -1;
			lExcludeCols[5] = -1;

			// The selection is saved as a user preference before any lookup, whether or not the
			// names resolve.
			User.gbSetUserPreference(oClientInfo, "SerialLetterPlaceholders", sItemList, false, false);

			//Platzhalter holen
			for (x = 0; x <= itemArray.Length - 1; x++)
			{
				// Names not found in tsPlaceholders, or whose module is not available, add nothing
				// to the header or the columns.
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsPlaceholders", "PlaceholderName = " + itemArray[x].gs2Sql());

				if (!rs.EOF && AddInModules.gbModuleAvailable(oClientInfo, rs.get_Item("PartnerID").sValue, rs.get_Item("ModuleID").sValue))
				{
					sPlaceHolder = rs.get_Fields("PlaceholderName").sValue;
					lPlaceholderType = rs.get_Fields("PlaceholderType").lValue;
					sPlaceholderField = rs.get_Fields("PlaceholderField").sValue;
					sPlaceholderTable = rs.get_Fields("PlaceholderTable").sValue;
					// The translated description becomes the header caption of this placeholder's
					// column.
					sPlaceholderDesc = Dictionary.gsTranslate(oClientInfo, rs.get_Fields("PlaceholderDesc").sValue);
					lPlaceholderRelTyp = rs.get_Fields("PlaceholderRelTyp").lValue;
					sPlaceholderRelTable = rs.get_Fields("PlaceholderRelTable").sValue;
					sPlaceholderRelField = rs.get_Fields("PlaceholderRelField").sValue;
					sPlaceholderRelFieldValue = rs.get_Fields("PlaceholderRelFieldValue").sValue;
					lPlaceholderRelFieldValueTyp = rs.get_Fields("PlaceholderRelFieldValueTyp").lValue;
					lPlaceholderRelDestTyp = rs.get_Fields("PlaceholderRelDestTyp").lValue;
					sPlaceholderRelDestTable = rs.get_Fields("PlaceholderRelDestTable").sValue;
					sPlaceholderRelDestField = rs.get_Fields("PlaceholderRelDestField").sValue;
					sPlaceholderTableClause = rs.get_Fields("PlaceholderTableClause").sValue;

					// Type 1 is a field reachable from the recipient, either directly or through a
					// relation table and an optional destination table.
					if (lPlaceholderType == 1)
					{
						if (sHeader.bIsNotNullOrEmpty())
							sHeader = sHeader + ";" + sPlaceholderDesc;
						else
							sHeader = sPlaceholderDesc;

						// Verknüpfung von den Empfängern zur Platzhalter-Tabelle
						sKeyField = msKeyField(sPlaceholderTable);
						// Joins the placeholder table on ContactID or AddressID. For tdContacts
						// this gives "LEFT JOIN tdContacts AS tdContacts ON
						// tdMarketingActivityAddresses.ContactID = tdContacts.ContactID".
						mAddJoin(col, msLeftJoin("tdMarketingActivityAddresses", sPlaceholderTable, sPlaceholderTable, sKeyField, sKeyField));

						// A relation type of -1 means the value sits directly in the placeholder
						// table.
						if (lPlaceholderRelTyp == -1)
						{
							sValue = sPlaceholderTable + "." + sPlaceholderField;
						}
						else
						{
							// Verknüpfung zur Relations-Tabelle
							sRelAlias = sPlaceholderRelTable + "_" + sPlaceholderTable;
							// The alias combines both table names, e.g. relation table R on table
							// T gives "R_T", so the same relation table can be joined from
							// different tables.
							sTemplateParam = msLeftJoin(sPlaceholderTable, sPlaceholderRelTable, sRelAlias, sPlaceholderField, sPlaceholderRelField);

							// The table clause is attached to the relation join only when no
							// destination table follows.
							if (lPlaceholderRelDestTyp == -1)
							{
								if (sPlaceholderTableClause.bIsNotNullOrEmpty())
									sTemplateParam = sTemplateParam + " AND " + sPlaceholderTableClause;
								mAddJoin(col, sTemplateParam);

								sValue = sRelAlias + "." + sPlaceholderRelFieldValue;
							}
							else
							{
								mAddJoin(col, sTemplateParam);

								// Verknüpfung zur Ziel-Tabelle
								sDestAlias = sPlaceholderRelDestTable + "_" + sRelAlias;
								// The destination alias is prefixed onto the relation alias, e.g.
								// "D_R_T", and joins on the field named by
								// PlaceholderRelFieldValue in both tables.
								mAddJoin(col, msLeftJoin(sRelAlias, sPlaceholderRelDestTable, sDestAlias, sPlaceholderRelFieldValue, sPlaceholderRelFieldValue));

								sValue = sDestAlias + "." + sPlaceholderRelDestField;
							}
						}

						// lCounter is the 1-based position of the column just added in sTableCols
						// and matches the field index + 1 of the result.
						lCounter = lCounter + 1;
						if (sTableCols.bIsNotNullOrEmpty())
							sTableCols = sTableCols + "," + sValue;
						else
							sTableCols = sValue;
					}
					else
					{
						// Types 2 and -1 have no SQL column; their names and descriptions are
						// collected in two comma lists that stay in step and are appended to each
						// row after the SQL columns.
						if (lPlaceholderType == 2 || lPlaceholderType == -1)
						{
							if (sAllTemplateParam.bIsNotNullOrEmpty())
							{
								sAllTemplateParam = sAllTemplateParam + "," + sPlaceholderDesc;
								sDefaultPlaceholders = sDefaultPlaceholders + "," + sPlaceHolder;
							}
							else
							{
								sAllTemplateParam = sPlaceholderDesc;
								sDefaultPlaceholders = sPlaceHolder;
							}
						}

						// Type 3 adds two adjacent columns with the same field name, one from the
						// main table and one from the relation table; when rows are read, they
						// merge into one cell.
						if (lPlaceholderType == 3)
						{
							if (sHeader.bIsNotNullOrEmpty())
								sHeader = sHeader + ";" + sPlaceholderDesc;
							else
								sHeader = sPlaceholderDesc;

							// erste Spalte aus der Haupttabelle
							sKeyField = msKeyField(sPlaceholderTable);
							mAddJoin(col, msLeftJoin("tdMarketingActivityAddresses", sPlaceholderTable, sPlaceholderTable, sKeyField, sKeyField));

							sValue = sPlaceholderTable + "." + sPlaceholderField;
							lCounter = lCounter + 1;
							if (sTableCols.bIsNotNullOrEmpty())
								sTableCols = sTableCols + "," + sValue;
							else
								sTableCols = sValue;

							// diese Spalte wird beim Auslesen mit der folgenden zusammengefasst
							if (lExcludeCols[1] == -1) lExcludeCols[1] = lCounter;
							else if (lExcludeCols[2] == -1) lExcludeCols[2] = lCounter;
							else if (lExcludeCols[3] == -1) lExcludeCols[3] = lCounter;
							else if (lExcludeCols[4] == -1) lExcludeCols[4] = lCounter;
							else if (lExcludeCols[5] == -1) lExcludeCols[5] = lCounter;

							// zweite Spalte aus der Relations-Tabelle
							sKeyField = msKeyField(sPlaceholderRelTable);
							// The second column uses the relation table with its own key join, so
							// the pair sits at positions lCounter - 1 and lCounter.
							mAddJoin(col, msLeftJoin("tdMarketingActivityAddresses", sPlaceholderRelTable, sPlaceholderRelTable, sKeyField, sKeyField));

							sValue = sPlaceholderRelTable + "." + sPlaceholderField;
							lCounter = lCounter + 1;
							if (sTableCols.bIsNotNullOrEmpty())
								sTableCols = sTableCols + "," + sValue;
							else
								sTableCols = sValue;
						}
					}
				}
				rs = null;
			}

			// Without at least one column placeholder no query runs, and only the initial
			// FastString is returned.
			if (sTableCols.bIsNotNullOrEmpty())
			{
				defaultNames = StringFunctions.Split(sDefaultPlaceholders, ",");
				defaultDescs = StringFunctions.Split(sAllTemplateParam, ",");
				// cCols is split before AddressID and ContactID may be appended below, so those
				// extra columns are never written as row cells.
				cCols = StringFunctions.Split(sTableCols, ",");

				// Tabellen mit geschachtelten Joins aufbauen
				sTableStruct = "";
				// One "(" per join, then each join followed by ")". Two joins give
				// "((tdMarketingActivityAddresses LEFT JOIN A ... ) LEFT JOIN B ... ) ".
				for (x = 0; x <= col.Count() - 1; x++)
				{
					sTableStruct = sTableStruct + "(";
				}

				sTableStruct = sTableStruct + "tdMarketingActivityAddresses ";

				for (x = 0; x <= col.Count() - 1; x++)
				{
					sTableStruct = sTableStruct + Convert.ToString(col[x]) + " ";
					if (x < col.Count())
						sTableStruct = sTableStruct + ") ";
				}

				// Restricts the rows to the recipients of the activity given in sID.
				sWhere = "tdMarketingActivityAddresses.ActivityID = " + DataTypeFunctions.glCInt(sID).ToString();

				// Adds the IDs when no column text contains them, so the custom-placeholder event
				// below can read them from each row.
				if (StringFunctions.InStr(-1, sTableCols, "AddressID", false) < 1)
					sTableCols = sTableCols + ",tdMarketingActivityAddresses.AddressID ";

				if (StringFunctions.InStr(-1, sTableCols, "ContactID", false) < 1)
					sTableCols = sTableCols + ",tdMarketingActivityAddresses.ContactID ";

				// The requested order is dropped unless tdAddresses is joined. When tdContacts is
				// joined, tdContacts.Matchcode is appended as a further sort key.
				if (StringFunctions.InStr(-1, sTableStruct, "tdAddresses ON", false) < 1)
					sResultOrder = "";

				if (StringFunctions.InStr(-1, sTableStruct, "tdContacts", false) > 0)
				{
					if (sResultOrder.bIsNotNullOrEmpty())
						sResultOrder = sResultOrder + ",";
					sResultOrder = sResultOrder + "tdContacts.Matchcode";
				}

				rs = DataMethods.grsGetDBRecordset(oClientInfo, sTableCols, sTableStruct, sWhere, "", sResultOrder);

				// The header is written only when rows exist; the descriptions of types 2 and -1
				// follow the column captions, and the line ends with ";<BR>".
				if (!rs.EOF)
				{
					for (x = 0; x <= defaultDescs.Length - 1; x++)
					{
						sHeader = sHeader + ";" + defaultDescs[x];
					}

					fsResult = new FastString();
					fsResult.bAppend(sHeader + ";<BR>");
				}

				while (!rs.EOF)
				{
					sRow = "";

					// x is the 0-based field index, while lExcludeCols stores 1-based positions,
					// hence the x + 1 comparisons.
					for (x = 0; x <= cCols.Length - 1; x++)
					{
						bGoOn = true;
						if (lExcludeCols[1] == x + 1) { bGoOn = false; }
						if (lExcludeCols[2] == x + 1) { bGoOn = false; }
						if (lExcludeCols[3] == x + 1) { bGoOn = false; }
						if (lExcludeCols[4] == x + 1) { bGoOn = false; }
						if (lExcludeCols[5] == x + 1) { bGoOn = false; }

						if (bGoOn)
						{
							// For a pair starting at position 2, x = 1 matches; field 2 is used
							// when it is not empty, otherwise field 1. x then advances to 2 so the
							// second column is not written again.
							sCellValue = rs.get_Fields(x).sValue;
						}
						else
						{
							// der Wert der Relations-Tabelle hat Vorrang
							if (rs.get_Item(x + 1).sValue.bIsNotNullOrEmpty())
								sCellValue = rs.get_Item(x + 1).sValue;
							else
								sCellValue = rs.get_Item(x).sValue;
							x = x + 1;
						}

						sRow = sRow + sCellValue + ";";
					}

					// Drops the trailing ";" left by the cell loop before the default placeholders
					// are appended.
					sRow = StringFunctions.Left(sRow, StringFunctions.Len(sRow) - 1);

					// Each type-2 or type-1 custom placeholder first goes to the
					// SetCustomPlaceholders event with this row's IDs; an empty NewText falls back
					// to msGetDefaultValue for the name.
					for (x = 0; x <= defaultNames.Length - 1; x++)
					{
						dorrador.Sys.Tools.DynamicObject DynParm = new dorrador.Sys.Tools.DynamicObject();

						DynParm.set_Prop("Placeholder", defaultNames[x]);
						if (rs.Fields.get_bItemExists("AddressID")) DynParm.set_Prop("AddressID", rs.get_Item("AddressID").lValue);
						if (rs.Fields.get_bItemExists("ContactID")) DynParm.set_Prop("ContactID", rs.get_Item("ContactID").lValue);

						string NewText;
						string errInf = "";
						SysEvents.gbRaiseAfterEventObject(oClientInfo, "PlaceHolders", "SetCustomPlaceholders", string.Empty, DynParm, ref errInf);

						NewText = DynParm.get_sProp("NewText", "");

						if (NewText.bIsNotNullOrEmpty())
						{
							sCellValue = NewText;
						}
						else
						{
							sCellValue = msGetDefaultValue(oClientInfo, defaultNames[x]);
						}

						sRow = sRow + ";" + sCellValue;
					}

					// Each line ends with ";", and "<BR>" separates lines but does not follow the
					// last one.
					fsResult.bAppend(sRow + ";");
					rs.MoveNext();

					if (!rs.EOF)
						fsResult.bAppend("<BR>");
				}

				rs = null;
			}
			return fsResult.sString;
		}

		// Neu 11.3.2008 ENDE -------------------------------

		// Schlüsselfeld für die Verknüpfung mit den Empfängern
		private static string msKeyField(string sTable)
		{
			// The comparison ignores case, so "TDCONTACTS" also links by ContactID; every other
			// table links by AddressID.
			if (StringFunctions.LCase(sTable) == "tdcontacts")
				return "ContactID";
			return "AddressID";
		}

		// Baut eine LEFT JOIN-Klausel
		private static string msLeftJoin(string sFromTable, string sJoinTable, string sAlias, string sFromField, string sToField)
		{
			// E.g. ("T", "R", "R_T", "F", "G") gives "LEFT JOIN R AS R_T ON T.F = R_T.G".
			return "LEFT JOIN " + sJoinTable + " AS " + sAlias + " ON " + sFromTable + "." + sFromField + " = " + sAlias + "." + sToField;
		}

		// Fügt eine Join-Klausel nur einmal hinzu
		private static void mAddJoin(Collection col, string sJoin)
		{
			// The clause text is also its key, and any exception from Add is swallowed, which is
			// how a repeated clause is left out.
			try
			{
				col.Add(sJoin, sJoin, -1, -1);
			}
			catch (Exception)
			{
			}
		}


		public static string gsGetNewSerialEMailPreview(ClientInfo oClientInfo, string sParams, string sText, int lAddressID)
		{
			// The shorter overloads fill in defaults in turn: no address out-parameter, ContactID
			// 0, no error text and CustomerID 0.
			string sEMailTo = "";
			return gsGetNewSerialEMailPreview(oClientInfo, sParams, sText, lAddressID, ref sEMailTo);
		}


		public static string gsGetNewSerialEMailPreview(ClientInfo oClientInfo, string sParams, string sText, int lAddressID, ref string sEMailTo)
		{
			return gsGetNewSerialEMailPreview(oClientInfo, sParams, sText, lAddressID, ref sEMailTo, 0);
		}

		public static string gsGetNewSerialEMailPreview(ClientInfo oClientInfo, string sParams, string sText, int lAddressID, ref string sEMailTo, int lContactID)
		{
			return gsGetNewSerialEMailPreview(oClientInfo, sParams, sText, lAddressID, ref sEMailTo, lContactID, false);
		}

		public static string gsGetNewSerialEMailPreview(ClientInfo oClientInfo, string sParams, string sText, int lAddressID, ref string sEMailTo, int lContactID, bool bShowEMailError)
		{
			return gsGetNewSerialEMailPreview(oClientInfo, sParams, sText, lAddressID, ref sEMailTo, lContactID, bShowEMailError, 0);
		}

		//NEU 25.06.2014 mit lCustomerID (wg. VM bei Kunden-Addresse mit mehreren Firmen ohne Kontakt)
		public static string gsGetNewSerialEMailPreview(ClientInfo oClientInfo, string sParams, string sText, int lAddressID, ref string sEMailTo, int lContactID, bool bShowEMailError, int lCustomerID)
		{
			// Looks up the recipient address the same way gSendMail2 does: first the contact's
			// e-mail, then the address's, each accepted only when gbCheckEmailAdress passes.
			// sEMailTo returns the last value read.
			bool bTestEMail = false;

			if (lContactID != 0)
			{
				sEMailTo = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID = " + lContactID);
				if (sEMailTo.bIsNotNullOrEmpty() && BasicFunctions.gbCheckEmailAdress(sEMailTo)) bTestEMail = true;
			}

			if (!bTestEMail)
			{
				sEMailTo = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID = " + lAddressID);
				if (sEMailTo.bIsNotNullOrEmpty() && BasicFunctions.gbCheckEmailAdress(sEMailTo)) bTestEMail = true;
			}

			// Only with bShowEMailError is a missing or invalid address reported; otherwise the
			// preview is produced without a valid recipient, with placeholder values HTML-encoded.
			if (!bTestEMail & bShowEMailError)
				return Dictionary.gsTranslate(oClientInfo, "Die E-Mail-Adresse ist falsch oder fehlt, daher ist keine Vorschau möglich.");
			else 
				return gsSetPlaceholders(oClientInfo, lAddressID, lContactID, lCustomerID, sText, true);
		}

		public static string gsXMLPlaceholders(ClientInfo oClientInfo, int lAddressID)
		{
			// Overloads default to ContactID 0 and to no entity and record.
			return gsXMLPlaceholders(oClientInfo, lAddressID, 0);
		}

		public static string gsXMLPlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID)
		{
			return gsXMLPlaceholders(oClientInfo, lAddressID, lContactID, "", 0);
		}

		public static string gsXMLPlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID, string sEntity, int lRecordID)
		{
			// Returns "<DOC>...</DOC>" with one element per displayed placeholder whose module is
			// available. Each element is named after the translated description with spaces
			// removed and holds the XML-encoded value. Type 1 follows the same table chain as
			// msReplaceOnePlaceHolder, type 2 uses msGetDefaultValue, type 3 stays empty, type 4
			// reads the current entity record and type -1 asks an event.
			Recordset rs;

			string sTmp;

			string sValue = "";

			string sXML = "";

			string sPlaceHolder;
			int lPlaceholderType;
			string sPlaceholderField;
			string sPlaceholderTable;
			int lPlaceholderF2Table;
			string sPlaceholderF2Field;
			string sPlaceholderDesc;
			int lPlaceholderRelTyp;
			string sPlaceholderRelTable;
			string sPlaceholderRelField;
			string sPlaceholderRelFieldValue;
			int lPlaceholderRelFieldValueTyp;
			int lPlaceholderRelDestTyp;
			string sPlaceholderRelDestTable;
			string sPlaceholderRelDestField;
			int lInActive;
			string sTableClause;


			// When set, customer lookups add InActive=0 to their condition.
			bool bCustInActive = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PlaceholderCustomerDataNoInActive", false);

			sXML = "";


			rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsPlaceholders", "Displayed=-1");
			while (!rs.EOF)
			{
				bool bModule = AddInModules.gbModuleAvailable(oClientInfo, rs.get_Item("PartnerID").sValue, rs.get_Item("ModuleID").sValue);

				if (bModule)
				{

					// The roles are swapped here: sPlaceHolder holds the translated description
					// used as element name, and sPlaceholderDesc holds the internal name passed to
					// msGetDefaultValue.
					sPlaceHolder = Dictionary.gsTranslate(oClientInfo, rs.get_Fields("PlaceholderDesc").sValue);
					sPlaceholderDesc = rs.get_Fields("PlaceholderName").sValue;
					lPlaceholderType = rs.get_Fields("PlaceholderType").lValue;

					sPlaceholderField = rs.get_Fields("PlaceholderField").sValue;
					sPlaceholderTable = rs.get_Fields("PlaceholderTable").sValue;

					lPlaceholderRelTyp = rs.get_Fields("PlaceholderRelTyp").lValue;
					sPlaceholderRelTable = rs.get_Fields("PlaceholderRelTable").sValue;
					sPlaceholderRelField = rs.get_Fields("PlaceholderRelField").sValue;
					sPlaceholderRelFieldValue = rs.get_Fields("PlaceholderRelFieldValue").sValue;
					lPlaceholderRelFieldValueTyp = rs.get_Fields("PlaceholderRelFieldValueTyp").lValue;
					lPlaceholderRelDestTyp = rs.get_Fields("PlaceholderRelDestTyp").lValue;
					sPlaceholderRelDestTable = rs.get_Fields("PlaceholderRelDestTable").sValue;
					sPlaceholderRelDestField = rs.get_Fields("PlaceholderRelDestField").sValue;
					sTableClause = rs.get_Item("PlaceHolderTableClause").sValue;

					if (lPlaceholderType == 1)
					{
						if (lPlaceholderRelTyp == -1)
						{
							// The condition starts from the address and narrows it for contact
							// tables.
							sTmp = "AddressID=" + lAddressID;

							if (sPlaceholderTable == "tdContacts")
							{
								// Without a contact, the lowest ContactID among the address's
								// active contacts is used.
								if (lContactID == 0)
								{
									lInActive = DataMethods.glGetDBValue(oClientInfo, "MIN(ContactID)", sPlaceholderTable, sTmp + " AND InActive=0");
									sTmp = sTmp + " AND ContactID=" + lInActive;
								}
								else
									sTmp = sTmp + " AND ContactID=" + lContactID;
							}

							if (sTableClause.bIsNotNullOrEmpty())
								sTmp = sTmp.gsClauseAnd(sTableClause);
							
							if (bCustInActive && sPlaceholderTable == "tdCustomers")
								sTmp = sTmp.gsClauseAnd(sPlaceholderTable + ".InActive=0");

							sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
						}
						else
						{
							// Same start condition as above, used to read the key that leads into
							// the relation table.
							sTmp = "AddressID = " + lAddressID.ToString();

							if (sPlaceholderTable == "tdContacts")
							{
								if (lContactID == 0)
								{
									lInActive = DataMethods.glGetDBValue(oClientInfo, "MIN(ContactID)", sPlaceholderTable, sTmp + " AND InActive=0");
									sTmp = sTmp + " AND ContactID=" + lInActive;
								}
								else
									sTmp = sTmp + " AND ContactID=" + lContactID;
							}

							if (sTableClause.bIsNotNullOrEmpty())
								sTmp = sTmp.gsClauseAnd(sTableClause);

							if (bCustInActive && sPlaceholderTable == "tdCustomers")
								sTmp = sTmp.gsClauseAnd(sPlaceholderTable + ".InActive=0");

							// Relation type 0 means a text key quoted with gs2Sql; any other value
							// means an integer key.
							if (lPlaceholderRelTyp == 0)
							{
								sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
								sTmp = sPlaceholderRelField + " = " + sValue.gs2Sql();
							}
							else
							{
								lPlaceholderF2Table = DataMethods.glGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
								sTmp = sPlaceholderRelField + " = " + lPlaceholderF2Table;
							}


							// A destination type of -1 stops at the relation table; any other
							// value takes one more hop through the value field into the
							// destination table.
							if (lPlaceholderRelDestTyp == -1)
							{
								if (lPlaceholderRelFieldValueTyp == 0)
									sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp);
								else
									sValue = DataMethods.glGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp).ToString();
							}
							else
							{
								// The value-field type decides whether the key into the
								// destination table is quoted text or an integer.
								if (lPlaceholderRelFieldValueTyp == 0)
								{
									sPlaceholderF2Field = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp);
									sTmp = sPlaceholderRelFieldValue + " = " + sPlaceholderF2Field.gs2Sql();
								}
								else
								{
									lPlaceholderF2Table = DataMethods.glGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp);
									sTmp = sPlaceholderRelFieldValue + " = " + lPlaceholderF2Table;
								}

								if (lPlaceholderRelDestTyp == 0)
									sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderRelDestField, sPlaceholderRelDestTable, sTmp);
								else
									sValue = DataMethods.glGetDBValue(oClientInfo, sPlaceholderRelDestField, sPlaceholderRelDestTable, sTmp).ToString();
							}
						}
					}
					else if (lPlaceholderType == 2)
					{
						sValue = msGetDefaultValue(oClientInfo, sPlaceholderDesc);
					}
					else if (lPlaceholderType == 3)
					{
						// Type 3 has no value in this XML.
						sValue = "";
					}
					else if (lPlaceholderType == 4)
					{
						// Type 4 is filled only when the entity's table matches the placeholder
						// table, ignoring case; otherwise its element stays empty.
						bool bEntityPlaceholder = false;
						string sEntityTable = Entities.gsGetEntityTable(oClientInfo, sEntity);
						sValue = "";

						sTmp = Entities.gsGetEntityClause(oClientInfo, sEntity, lRecordID);

						if (sEntityTable.ToLower() == sPlaceholderTable.ToLower())
							bEntityPlaceholder = true;

						if (bEntityPlaceholder)
							sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
					}
					else if (lPlaceholderType == -1)
					{
						//V2009 custom placeholders
						DynamicObject CustomPlaceholder = new DynamicObject();
						string errInfCustomContact = "";

						CustomPlaceholder.set_Prop("rsPlaceholders", rs);
						CustomPlaceholder.set_Prop("Placeholder", sPlaceHolder);
						CustomPlaceholder.set_Prop("AddressID", lAddressID);
						CustomPlaceholder.set_Prop("ContactID", lContactID);
						CustomPlaceholder.set_Prop("Entity", sEntity);
						CustomPlaceholder.set_Prop("RecordID", lRecordID);
						// A failed event adds an error and makes the whole method return "", not
						// just this element.
						if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "PlaceHolders", "SetCustomPlaceholders2", string.Empty, CustomPlaceholder, ref errInfCustomContact))
						{
							oClientInfo.oErrors.bAdd(0, errInfCustomContact, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
							return "";
						}

						sValue = CustomPlaceholder.get_sProp("NewText");
					}

					// Spaces are removed so the description forms one element name, e.g. "Customer
					// Name" becomes CustomerName.
					sPlaceHolder = sPlaceHolder.Replace(" ", "");
					sXML = sXML + "<" + sPlaceHolder + ">" + XmlFunctions.gsXMLEncodeEx(sValue) + "</" + sPlaceHolder + ">";
				}

				rs.MoveNext();
			}

			rs = null;
			return "<DOC>" + sXML + "</DOC>";
		}

		public static int glCreateSalesContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, DateTime dtContactDate, int lActivtiyID)
		{
			// Overloads fill the missing arguments with empty reference text, zero IDs and finally
			// the current user.
			return glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, dtContactDate, lActivtiyID, "", "");
		}

		public static int glCreateSalesContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, DateTime dtContactDate, int lActivtiyID, string sReferenceID, string sReferenceType)
		{
			return glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, dtContactDate, lActivtiyID, sReferenceID, sReferenceType, 0, 0);
		}

		public static int glCreateSalesContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, DateTime dtContactDate, int lActivtiyID, string sReferenceID, string sReferenceType, int lContactPartnerID)
		{
			return glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, dtContactDate, lActivtiyID, sReferenceID, sReferenceType, lContactPartnerID, 0);
		}

		public static int glCreateSalesContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, DateTime dtContactDate, int lActivtiyID, string sReferenceID, string sReferenceType, int lContactPartnerID, int lCRMEvent)
		{
			return glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, dtContactDate, lActivtiyID, sReferenceID, sReferenceType, lContactPartnerID, lCRMEvent, 0);
		}

		public static int glCreateSalesContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, DateTime dtContactDate, int lActivtiyID, string sReferenceID, string sReferenceType, int lContactPartnerID, int lCRMEvent, int lSalesProject)
		{
			return glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, dtContactDate, lActivtiyID, sReferenceID, sReferenceType, lContactPartnerID, lCRMEvent, lSalesProject, oClientInfo.oClientProperties.sCurrentUser);
		}

		public static int glCreateSalesContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, DateTime dtContactDate, int lActivtiyID, string sReferenceID, string sReferenceType, int lContactPartnerID, int lCRMEvent, int lSalesProject, string sUserName)
		{
			// An empty user name falls back to the current user; CreationUser is the current user
			// in every case.
			if (sUserName.bIsNullOrEmpty())
				sUserName = oClientInfo.oClientProperties.sCurrentUser;

			// The ID is drawn before the insert and is the value returned.
			int lnewID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContacts");

			// The description is cut to 100 characters, the contact date keeps its time part, and
			// CreationDate is the current time.
			string sSQL = "INSERT INTO tdSalesContacts (ContactID, AddressID,  ContactDate,  ContactType, ContactTopic, ContactDesc, UserName, ContactResult, ActivityID,ReferenceID,ReferenceType,ContactPartner,CRmEvent,SalesProject,CreationDate,CreationUser) VALUES ("
				+ lnewID.ToString()
				+ "," + lAddressID.ToString()
				+ "," + DataTools.gsDateTime2Sql(dtContactDate)
				+ "," + lContactType.ToString()
				+ "," + lContactTopic.ToString()
				+ "," + DataTools.gsStr2Sql(StringFunctions.Left(sContactDesc, 100))
				+ "," + DataTools.gsStr2Sql(sUserName)
				+ "," + lContactResult.ToString()
				+ "," + lActivtiyID.ToString()
				+ "," + DataTools.gsStr2Sql(sReferenceID)
				+ "," + DataTools.gsStr2Sql(sReferenceType)
				+ "," + lContactPartnerID.ToString()
				+ "," + lCRMEvent.ToString()
				+ "," + lSalesProject.ToString()
				+ ", " + System.DateTime.Now.gs2Sql(true) + ", " + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() +
				")";

			DataMethods2.glDBExecute(oClientInfo, sSQL);

			// A task is created from the new contact right after the insert, so the contact row
			// must already exist.
			SalesContact.glCreateBasicTaskFromSalesContact(oClientInfo, lnewID);
			return lnewID;

		}

		private static void mSendMail(ClientInfo oClientInfo, int lActivtiyID, int lAddressID, string sEMailSender, string sEMailTopic, string sEMailFormat, string sEMailPriority, string sEMailText, int lContactID)
		{
			//Depricated
		}

		public static void gSendMail2(ClientInfo oClientInfo, int lActivtiyID, int lAddressID, string sEMailSender, string sEMailTopic, string sEMailFormat, string sEMailPriority, string sEMailText, int lContactID, string sContactDesc, string sContactType, string sContactTopic, string sContactResult, string sDocIDs)
		{
			// These overloads default the event ID and then the CRM project ID to 0.
			gSendMail2(oClientInfo, lActivtiyID, lAddressID, sEMailSender, sEMailTopic, sEMailFormat, sEMailPriority, sEMailText, lContactID, sContactDesc, sContactType, sContactTopic, sContactResult, sDocIDs, 0);
		}

		public static void gSendMail2(ClientInfo oClientInfo, int lActivtiyID, int lAddressID, string sEMailSender, string sEMailTopic, string sEMailFormat, string sEMailPriority, string sEMailText, int lContactID, string sContactDesc, string sContactType, string sContactTopic, string sContactResult, string sDocIDs, int lEventID)
		{
			gSendMail2(oClientInfo, lActivtiyID, lAddressID, sEMailSender, sEMailTopic, sEMailFormat, sEMailPriority, sEMailText, lContactID, sContactDesc, sContactType, sContactTopic, sContactResult, sDocIDs, lEventID, 0);
		}

		public static void gSendMail2(ClientInfo oClientInfo, int lActivtiyID, int lAddressID, string sEMailSender, string sEMailTopic, string sEMailFormat, string sEMailPriority, string sEMailText, int lContactID, string sContactDesc, string sContactType, string sContactTopic, string sContactResult, string sDocIDs, int lEventID, int lCRMProjectID)
		{
			// Sends one serial e-mail and records the outcome in the recipient row. Outcomes are a
			// missing address, a duplicate address, "sent to" or the send error. Placeholders in
			// subject and text are resolved for this address and contact. The error list is
			// cleared at the end, so one failed recipient does not stop the others.
			string sEMailTo = "";
			int lFormat;
			wfEnumImportance iImportance;
			string sMarketingSignature = "";
			string sSQL;
			string sErrorText;
			string sError = "";
			bool bCanSend = false;

			int newID1 = 0;
			int newID2 = 0;

			EMailAddress emailNew = new EMailAddress();

			// The format string must be numeric; "0" selects the HTML branch below and any other
			// number the plain-text branch.
			lFormat = Convert.ToInt32(sEMailFormat);
			iImportance = (wfEnumImportance) DataTypeFunctions.glCInt(sEMailPriority);

			// The contact's address is tried first and the address record's second, each accepted
			// only when gbCheckEmailAdress passes.
			if (lContactID != 0)
			{
				sEMailTo = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID = " + lContactID);
				if (sEMailTo.bIsNotNullOrEmpty() && BasicFunctions.gbCheckEmailAdress(sEMailTo)) bCanSend = true;
			}

			if (!bCanSend)
			{
				sEMailTo = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID = " + lAddressID);
				if (sEMailTo.bIsNotNullOrEmpty() && BasicFunctions.gbCheckEmailAdress(sEMailTo)) bCanSend = true;
			}


			/*-----------------------------------------------------------------------------------------------*/
			bool bSend = true;
			// The before-event can suppress sending by setting SendMail, which becomes the send
			// flag passed to gbSaveMail. With Processed set, it supplies the address in EMailTo
			// and validity in Found. The ID property is named ActivtiyID as it stands.
			DynamicObject EMailParticipant = new DynamicObject();
			EMailParticipant.set_Prop("AddressID", lAddressID);
			EMailParticipant.set_Prop("ContactID", lContactID);
			EMailParticipant.set_Prop("ActivtiyID", lActivtiyID);
			EMailParticipant.set_Prop("SendMail", bSend);

			string sErrInfo = "";
			// The handler's answers are read only when the event returns true; sErrInfo is kept as
			// the status text should no address be found.
			if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Activities", "SendMail2", string.Empty, EMailParticipant, ref sErrInfo))
			{
				bSend = EMailParticipant.get_bProp("SendMail");

				if (EMailParticipant.get_bProp("Processed"))
				{
					sEMailTo = EMailParticipant.get_sProp("EMailTo");
					bCanSend = EMailParticipant.get_bProp("Found");
				}
			}

			// This condition names the recipient row and is reused by each status update below.
			sSQL = "AddressID = " + lAddressID
				+ "   AND ActivityID = " + lActivtiyID
				+ "   AND ContactID = " + lContactID;

			// Without a usable address, the status is set and the method returns before any mail
			// is saved.
			if (!bCanSend)
			{
				if (sErrInfo.bIsNotNullOrEmpty())
					sErrorText = sErrInfo;
				else
					sErrorText = Dictionary.gsTranslate(oClientInfo, "E-Mail-Adresse falsch oder fehlt");

				sSQL = "UPDATE tdMarketingActivityAddresses SET Status =" + DataTools.gsStr2Sql(sErrorText) + " WHERE " + sSQL;
				DataMethods2.glDBExecute(oClientInfo, sSQL);
				return;
			}

			// The duplicate check works because each recipient's address is written to its row
			// only after this check, so earlier recipients of the same activity already hold
			// theirs.
			if (DataMethods.gbDBExists(oClientInfo, "EMail", "tdMarketingActivityAddresses", "ActivityID=" + lActivtiyID + " AND EMail=" + DataTools.gsStr2Sql(sEMailTo)))
			{
				sErrorText = Dictionary.gsTranslate(oClientInfo, "Doppelte E-Mail-Adresse");
				sSQL = "UPDATE tdMarketingActivityAddresses SET Status =" + DataTools.gsStr2Sql(StringFunctions.Left(sErrorText, 255)) + " WHERE " + sSQL;
				DataMethods2.glDBExecute(oClientInfo, sSQL);
				return;
			}

			// The stored address is cut to 100 characters.
			sSQL = "UPDATE tdMarketingActivityAddresses SET EMail = " + DataTools.gsStr2Sql(StringFunctions.Left(sEMailTo, 100)) + " WHERE " + sSQL;
			DataMethods2.glDBExecute(oClientInfo, sSQL);

			//dokumente in EMail einfügen
			sEMailText = DocDocumentsT.gsFillDocuments(oClientInfo, sEMailText, false);

			// Values are HTML-encoded in the body but not in the subject.
			sEMailText = gsSetPlaceholders(oClientInfo, lAddressID, lContactID, sEMailText, true);
			sEMailTopic = gsSetPlaceholders(oClientInfo, lAddressID, lContactID, sEMailTopic, false);

			//E-Mailadresse ergänzen !
			//E-Mail alias-Adresse nachschauen
			emailNew.lAddressID = lAddressID;
			emailNew.lContactID = lContactID;
			emailNew.sEMail = sEMailTo;
			emailNew.SetEMailAlias(oClientInfo);
			sEMailTo = emailNew.sAddress;

			// Format 0 passes the text to gbSaveMail with format flag 0; the other branch converts
			// it to plain text and passes flag 1.
			if (lFormat == 0)
			{
				sMarketingSignature = "<!DOCTYPE HTML PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">"
									 + StringFunctions.vbCrLf();
				sMarketingSignature = sMarketingSignature + "<html>";
				sMarketingSignature = sMarketingSignature + "<head>";
				sMarketingSignature = sMarketingSignature + "<meta http-equiv=\"Content-Type\"";
				sMarketingSignature = sMarketingSignature + "\"content=\"text/html; charset=iso-8859-1\">";
				sMarketingSignature = sMarketingSignature + "</head>";
				sMarketingSignature = sMarketingSignature + "<body>";
				sMarketingSignature = sMarketingSignature + sEMailText;
				sMarketingSignature = sMarketingSignature + "<BR>";
				sMarketingSignature = sMarketingSignature + "</body>";
				sMarketingSignature = sMarketingSignature + "</html>";

				// Versenden
				if (MailTools.gbSaveMail(oClientInfo,
					ref newID1,
					ref newID2,
					sEMailSender,
					sEMailTo,
					"",
					"",
					sEMailTopic,
					sEMailText,
					0,
					bSend,
					sContactDesc,
					sContactType,
					sContactTopic,
					sContactResult,
					sDocIDs,
					iImportance,
					lEventID, 0, 0, "", lCRMProjectID))
				{
					sError = "";
				}
				else
				{
					// On failure the current error text is kept for the status line.
					sError = oClientInfo.oErrors.sErrText();
				}
			}
			else
			{
				sMarketingSignature = StringFunctions.gsConvertHTML2Plain(sEMailText);

				if (MailTools.gbSaveMail(oClientInfo,
					ref newID1,
					ref newID2,
					sEMailSender,
					sEMailTo,
					"",
					"",
					sEMailTopic,
					sMarketingSignature,
					1,
					bSend,
					sContactDesc,
					sContactType,
					sContactTopic,
					sContactResult,
					sDocIDs,
					iImportance,
					lEventID, 0, 0, "", lCRMProjectID))
				{
					sError = "";
				}
				else
				{
					sError = oClientInfo.oErrors.sErrText();
				}
			}

			// After a successful send, the status shows the address from the alias object.
			if(sError.bIsNullOrEmpty())
				sEMailTo = emailNew.sEMail;

			if (sError.bIsNotNullOrEmpty())
			{
				sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Versand:" + sError);
			}
			else
			{
				sErrorText = Dictionary.gsTranslate(oClientInfo, "Versendet an:") + sEMailTo;
			}

			// The status text is cut to 255 characters and written to the same recipient row.
			sSQL = "UPDATE tdMarketingActivityAddresses SET Status ="
				 + DataTools.gsStr2Sql(StringFunctions.Left(sErrorText, 255))
				 + " WHERE AddressID = " + lAddressID
				 + "   AND ActivityID = " + lActivtiyID
				 + "   AND ContactID = " + lContactID;

			DataMethods2.glDBExecute(oClientInfo, sSQL);

			//Falls eine Fehlermeldung entstand (z.B. Versand war fehlgeschlagen), wird diese hier wieder gelöscht, 
			//ansonsten ist wegen einem Fehler der gesamte Serienbrief-Versand abgebrochen 
			oClientInfo.oErrors.bClear();

		}
		// Sendet ein Serienbrief-Mail

		// Ersetzt markierte Platzhalter im Text durch Tabelle-Referenzen
		static internal string msSetPlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID, string sEMailText)
		{
			// Uses HTML encoding and CustomerID 0.
			return gsSetPlaceholders(oClientInfo, lAddressID, lContactID, sEMailText, true);
		}



		public static string gsSetPlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID, string sText, bool bEncodeStringHTML)
		{
			// CustomerID 0 lets customer placeholders fall back to the AddressID condition in
			// msReplaceOnePlaceHolder.
			return gsSetPlaceholders(oClientInfo, lAddressID, lContactID, 0, sText, bEncodeStringHTML);
		}

		public static string gsSetPlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID, int lCustomerID, string sText, bool bEncodeStringHTML)
		{
			string sReplace;

			// Reads every placeholder, not only displayed ones. For each available module it
			// replaces "$description$" and then "$translated description$", each only when present
			// in the text.
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsPlaceholders", "");
			while (!rs.EOF)
			{
				bool bModule = AddInModules.gbModuleAvailable(oClientInfo, rs.get_Item("PartnerID").sValue, rs.get_Item("ModuleID").sValue);

				if (bModule)
				{
					sReplace = "$" + rs.get_Fields("PlaceholderDesc").sValue + "$";
					if (StringFunctions.InStr(1, sText, sReplace, true) > 0)
						sText = msReplaceOnePlaceHolder(oClientInfo, rs, sText, sReplace, lAddressID, lContactID, lCustomerID, bEncodeStringHTML);

					// jetzt den lokalisierten Namen probieren
					sReplace = "$" + Dictionary.gsTranslate(oClientInfo, rs.get_Fields("PlaceholderDesc").sValue) + "$";
					if (StringFunctions.InStr(1, sText, sReplace, true) > 0)
						sText = msReplaceOnePlaceHolder(oClientInfo, rs, sText, sReplace, lAddressID, lContactID, lCustomerID, bEncodeStringHTML);
				}
				rs.MoveNext();
			}

			//---- Newsletter-Abmelde-Link
			sReplace = "$CRMNewsletterUnsubscribeLink$";
			if (StringFunctions.InStr(1, sText, sReplace, false) > 0)
			{
				int lSubScribeType = 1;
				// The parameter text is "1;address;contact;division;database". It is encrypted,
				// stripped of its wfXML wrapper tags and appended as the Params value of the
				// unsubscribe page under the web root.
				string sSubscribeParam = lSubScribeType + ";" + lAddressID + ";" + lContactID + ";" + oClientInfo.oClientProperties.lDivisionNr.ToString() + ";" + oClientInfo.oClientProperties.get_sCurrentDatabase(false);
				sSubscribeParam = XmlFunctions.gsXMLEncrypt(sSubscribeParam, "<SUBSCRIBE_PARAM_KEY>");
				sSubscribeParam = StringFunctions.Replace(sSubscribeParam, "<wfXML>", "", true);
				sSubscribeParam = StringFunctions.Replace(sSubscribeParam, "</wfXML>", "", true);

				string linkAddress = SysOptions.get_sWebRootName(oClientInfo.bSSLRequest, oClientInfo.sAppName) + "/services/Unsubscribe.aspx?Params=" + sSubscribeParam;

				sText = StringFunctions.Replace(sText, sReplace, linkAddress, false);
			}
			return sText;
		}

		static string msGetDefaultValue(ClientInfo oClientInfo, string sDefault)
		{
			// A before-event can supply the value; only when it returns nothing is the built-in
			// switch used.
			string sValue;

			string sNewText = "";
			SysEvents.gbRaiseBeforeEvent(oClientInfo, "Placeholders", "GetDefaultValue", sDefault, ref sNewText);
			if (sNewText.bIsNotNullOrEmpty())
				return sNewText;

			string user;

			// A user name stored in the session cache replaces the current user for the user
			// placeholders.
			user = oClientInfo.oSessionCache.gsGetValue("Placeholder", "Replace", "UserName", "");
			if (user.bIsNullOrEmpty()) user = oClientInfo.oClientProperties.sCurrentUser;



			// The name is wrapped in "$" so it matches the case labels and can be returned
			// unchanged by default.
			sDefault = "$" + sDefault + "$";

			switch (sDefault)
			{
				case "$Year$":
					// The period is the year times 1000 plus the period number, so integer
					// division gives the year, e.g. 5007 becomes 5.
					sValue = Convert.ToString(oClientInfo.oClientProperties.lCurrentPeriod / 1000);
					break;
				case "$Period$":
					sValue = Convert.ToString(oClientInfo.oClientProperties.lCurrentPeriod);
					break;
				case "$Division$":
					sValue = Convert.ToString(oClientInfo.oClientProperties.lDivisionNr);
					break;
				case "$Date$":
					sValue = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);
					break;
				case "$CurrentDate$":
					sValue = System.DateTime.Now.ToShortDateString();
					break;
				case "$CurrentTime$":
					sValue = System.DateTime.Now.ToShortTimeString();
					break;
				case "$YearFirstPeriod$":
					// Appends "001" to the year, e.g. 5007 gives "5001"; the last period appends
					// "012".
					sValue = (oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "001";
					break;
				case "$YearLastPeriod$":
					sValue = (oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "012";
					break;
				case "$YearFirstDate$":
					// The date is the one Period.gdtPeriod2Date returns for the year's first
					// period with the flag true; the last date uses period 012 with the flag
					// false.
					sValue = DataTypeFunctions.gsCStr(Period.gdtPeriod2Date(oClientInfo, Convert.ToInt32((oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "001"), true));
					break;
				case "$YearLastDate$":
					sValue = DataTypeFunctions.gsCStr(Period.gdtPeriod2Date(oClientInfo, Convert.ToInt32((oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "012"), false));
					break;
				case "$InternalCurrUnit$":
					sValue = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
					break;
				case "$User$":
					sValue = user;
					break;
				case "$UserDesc$":
					sValue = User.gsGetUserDesc(oClientInfo, user);
					break;
				case "$UserTelephone$":
					sValue = User.gsGetUserTelephone(oClientInfo, oClientInfo.sAppName, user);
					break;
				case "$UserEMail$":
					sValue = User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, user);
					break;
				case "$UserFax$":
					sValue = User.gsGetUserFax(oClientInfo, oClientInfo.sAppName, user);
					break;
				case "$UserFirstName$":
					sValue = User.gsGetUserFirstName(oClientInfo, user);
					break;
				case "$UserLastName$":
					sValue = User.gsGetUserLastName(oClientInfo, user);
					break;
				case "$UserFunction$":
					sValue = User.gsGetUserFunction(oClientInfo, user);
					break;
				case "$UserMobilePhone$":
					sValue = User.gsGetUserMobilePhone(oClientInfo, oClientInfo.sAppName, "");
					break;
				default:
					// Unknown names come back as "$name$", so replacing the placeholder leaves it
					// as it was.
					sValue = sDefault;
					break;
			}

			return sValue;
		}

		static string msReplaceOnePlaceHolder(ClientInfo oClientInfo, Recordset rs, string sEMailText, string sPlaceholder, int lAddressID, int lContactID, int lCustomerID, bool bEncodeStringHTML)
		{
			// Resolves the value for one tsPlaceholders row, the current row of rs, and replaces
			// every occurrence of sPlaceholder, the "$...$" text, in sEMailText. Type 1 walks a
			// chain of up to three tables, type 2 uses defaults or an encrypted code, and type 3
			// prefers the relation table with a fallback. Type 4 reads the session cache and type
			// -1 asks an event.
			string sValue = "";
			string sCodedText = "";

			string sPlaceHolder;
			int lPlaceholderType;
			string sPlaceholderField;
			string sPlaceholderTable;

			int lPlaceholderRelTyp;
			string sPlaceholderRelTable;
			string sPlaceholderRelField;
			string sPlaceholderRelFieldValue;
			int lPlaceholderRelFieldValueTyp;
			int lPlaceholderRelDestTyp;
			string sPlaceholderRelDestTable;
			string sPlaceholderRelDestField;
			string sPlaceholderTableClause;

			string errInf = "";

			// When set, customer lookups add InActive=0 to their condition.
			bool bCustInActive = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PlaceholderCustomerDataNoInActive", false);




			sPlaceHolder = rs.get_Fields("PlaceholderName").sValue;
			lPlaceholderType = rs.get_Fields("PlaceholderType").lValue;
			sPlaceholderField = rs.get_Fields("PlaceholderField").sValue;
			sPlaceholderTable = rs.get_Fields("PlaceholderTable").sValue;
			lPlaceholderRelTyp = rs.get_Fields("PlaceholderRelTyp").lValue;
			sPlaceholderRelTable = rs.get_Fields("PlaceholderRelTable").sValue;
			sPlaceholderRelField = rs.get_Fields("PlaceholderRelField").sValue;
			sPlaceholderRelFieldValue = rs.get_Fields("PlaceholderRelFieldValue").sValue;
			lPlaceholderRelFieldValueTyp = rs.get_Fields("PlaceholderRelFieldValueTyp").lValue;
			lPlaceholderRelDestTyp = rs.get_Fields("PlaceholderRelDestTyp").lValue;
			sPlaceholderRelDestTable = rs.get_Fields("PlaceholderRelDestTable").sValue;
			sPlaceholderRelDestField = rs.get_Fields("PlaceholderRelDestField").sValue;
			sPlaceholderTableClause = rs.get_Item("PlaceHolderTableClause").sValue;

			//z.B. Addressverknüpfung
			if (lPlaceholderType == 1)
			{
				string sTmp;
				// Contact tables use the contact ID. Customer tables use the customer ID only when
				// one above zero is given; all other tables use the address ID.
				if (sPlaceholderTable == "tdContacts")
					sTmp = "ContactID=" + lContactID;
				else if (sPlaceholderTable == "tdCustomers" && lCustomerID > 0)
					sTmp = "CustomerID=" + lCustomerID;
				else
					sTmp = "AddressID=" + lAddressID;

				if (sPlaceholderTableClause.bIsNotNullOrEmpty())
					sTmp = sTmp.gsClauseAnd(sPlaceholderTableClause);

				if (bCustInActive && sPlaceholderTable == "tdCustomers")
					sTmp = sTmp.gsClauseAnd(sPlaceholderTable + ".InActive=0");

				if (lPlaceholderRelTyp == -1)
				{
					// z.B.: E-Mailverteiler der Adresse im Fax
					sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
				}
				else
				{
					// z.B.: VM_Strasse steht in der Kundenadresse
					string sTmp2;
					// Relation type 0 reads a text key and quotes it; any other value reads an
					// integer key.
					if (lPlaceholderRelTyp == 0)
					{
						string sPlaceholderF2Field = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
						sTmp2 = sPlaceholderRelField + "=" + sPlaceholderF2Field.gs2Sql();
					}
					else
					{
						int lPlaceholderF2Table = DataMethods.glGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
						sTmp2 = sPlaceholderRelField + "=" + lPlaceholderF2Table;
					}

					//Parameter für Platzhalter-Tabelle
					string sTableClause = rs.get_Item("PlaceHolderRelTableClause").sValue;
					// The relation table clause is added only when it is not empty.
					sTmp2 = sTmp2.gsClauseAnd(sTableClause, sTableClause.bIsNotNullOrEmpty());

					if (lPlaceholderRelDestTyp == -1)
					{
						// z.B.: Strasse des Kunden
						if (lPlaceholderRelFieldValueTyp == 0)
							sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp2);
						else
							sValue = DataMethods.glGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp2).ToString();
					}
					else
					{
						string sTmp3;
						// The value-field type decides whether the key into the destination table
						// is quoted text or an integer.
						if (lPlaceholderRelFieldValueTyp == 0)
						{
							// z.B.: Pers Telefonnr. für Tabelledaerin telefonnr als String 
							string sPlaceholderF2Field = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp2);
							sTmp3 = sPlaceholderRelFieldValue + "=" + sPlaceholderF2Field.gs2Sql();
						}
						else
						{
							// z.B.: Personen-Detail-Telefonnr. (richtige id)
							int lPlaceholderF2Table = DataMethods.glGetDBValue(oClientInfo, sPlaceholderRelFieldValue, sPlaceholderRelTable, sTmp2);
							sTmp3 = sPlaceholderRelFieldValue + "=" + lPlaceholderF2Table;
						}

						// A destination type of 0 reads the value as text; any other value reads
						// it as an integer and converts it to text.
						if (lPlaceholderRelDestTyp == 0)
						{
							// z.B. : Tel im Detail
							string sPlaceholderF2Field = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderRelDestField, sPlaceholderRelDestTable, sTmp3);
							sValue = sPlaceholderF2Field;
						}
						else
						{
							// z.B. : Tel.-nummer mit INT im Feld
							int lPlaceholderF2Table = DataMethods.glGetDBValue(oClientInfo, sPlaceholderRelDestField, sPlaceholderRelDestTable, sTmp3);
							sValue = lPlaceholderF2Table.ToString();
						}
					}
				}
			}
			else if (lPlaceholderType == 2)
			{
				switch (sPlaceHolder)
				{
					case "mkAddAddress":
						// Replaces the placeholder with an encrypted "address;contact;today" code
						// at once; sValue stays empty, so the final replace changes nothing
						// further.
						sCodedText = lAddressID.ToString() + ";" + lContactID.ToString() + ";" + DateTime.Today.ToString();
						sCodedText = BasicFunctions.gsEncrypt(sCodedText, "<MARKETING_ADD_ADDRESS_KEY>");
						sEMailText = StringFunctions.Replace(sEMailText, sPlaceholder, sCodedText, true);
						break;
					default:
						sValue = msGetDefaultValue(oClientInfo, sPlaceHolder);
						break;
				}
			}
			else if (lPlaceholderType == 3)
			{
				// die Tabellen sind eine Kette
				string sTmp;
				// The relation table is read first with PlaceholderRelField; only an empty result
				// falls back to PlaceholderField in the main table.
				if (sPlaceholderRelTable == "tdContacts")
					sTmp = "ContactID=" + lContactID;
				else if (sPlaceholderRelTable == "tdCustomers" && lCustomerID > 0)
					sTmp = "CustomerID=" + lCustomerID;
				else
					sTmp = "AddressID=" + lAddressID;

				sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderRelField, sPlaceholderRelTable, sTmp);
				if (sValue.bIsNullOrEmpty())
				{
					// die Hauptquelle
					if (sPlaceholderTable == "tdContacts")
						sTmp = "ContactID = " + lContactID;
					else if (sPlaceholderTable == "tdCustomers" && lCustomerID > 0)
						sTmp = "CustomerID=" + lCustomerID;
					else
						sTmp = "AddressID = " + lAddressID;

					sValue = DataMethods.gsGetDBValue(oClientInfo, sPlaceholderField, sPlaceholderTable, sTmp);
				}
			}
			else if (lPlaceholderType == 4)
			{
				// Type 4 values come from the session cache under the full "$...$" text, and an
				// empty default is used when nothing is stored.
				sValue = oClientInfo.oSessionCache.gsGetValue("Placeholder", "Replace", sPlaceholder, "");
			}
			else if (lPlaceholderType == -1)
			{

				DynamicObject CustomPlaceholder = new DynamicObject();
				CustomPlaceholder.set_Prop("rsPlaceholders", rs);
				CustomPlaceholder.set_Prop("Placeholder", sPlaceholder);
				CustomPlaceholder.set_Prop("EMailText", sEMailText);
				CustomPlaceholder.set_Prop("AddressID", lAddressID);
				CustomPlaceholder.set_Prop("PlaceholderName", sPlaceHolder);
				CustomPlaceholder.set_Prop("ContactID", lContactID);
				// NewText starts with any value cached for this placeholder, so the event can keep
				// it or replace it.
				CustomPlaceholder.set_Prop("NewText", oClientInfo.oSessionCache.gsGetValue("Placeholder", "Replace", sPlaceholder, ""));
				if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "PlaceHolders", "SetCustomPlaceholders", string.Empty, CustomPlaceholder, ref errInf))
				{
					oClientInfo.oErrors.bAdd(0, errInf, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
					// A failed event adds an error and returns "", which blanks the whole text for
					// the caller.
					return "";
				}

				sValue = CustomPlaceholder.get_sProp("NewText");
				sCodedText = CustomPlaceholder.get_sProp("CodedText");

				// A CodedText from the event replaces the placeholder first, so the NewText
				// replace below finds nothing left to change.
				if (sCodedText.bIsNotNullOrEmpty())
					sEMailText = StringFunctions.Replace(sEMailText, sPlaceholder, sCodedText, true);
			}

			if (bEncodeStringHTML)
			{
				// Only the inserted value is encoded; the surrounding text is left as it is.
				sValue = StringFunctions.gsEncodeStringHTML(sValue);
			}

			return StringFunctions.Replace(sEMailText, sPlaceholder, sValue, true);
		}
	}
}
