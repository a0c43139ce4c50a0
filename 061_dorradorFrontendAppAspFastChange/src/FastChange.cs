/*
 * Applies or previews bulk field changes chosen in a client dialog, and returns an HTML status
 * list that describes each change. goChangeData reads the selected areas and each area's field
 * values from client values stored under sTitle. For every checked field it either updates an
 * attribute through the entity classes or runs the update statements declared for that field in
 * oXmlFields, with placeholders filled from the client properties. When bProcess is true,
 * mGetRecords first takes a snapshot of the records matching sClause; after all updates each
 * record is re-read and its differences are written to the change log. The attribute helpers read
 * tdAttributes rows through the filter that msAttributeClause picks for each entity number.
 */
using System;

using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;

using dorrador.BusinessTasks.Base.Updates.General;

namespace dorrador.FrontendApp.AspFastChange
{
	/// <summary>
	/// All members are static and keep no state between calls.
	/// </summary>
	public class FastChange
	{
		/// <summary>
		/// Preview overload that passes bProcess as false, so no statement runs and no change log
		/// is written. The returned list only shows the values that would be set.
		/// </summary>
		public static Collection goChangeData(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, string[] asKeys, string[] asNames, string sClause)
		{
			return goChangeData(oClientInfo, sTitle, oXmlFields, asKeys, asNames, sClause, false);
		}

		/// <summary>
		/// Returns null when the area selection stored under sTitle + "SelectChangeAreas" does not
		/// load as XML. Otherwise it returns a Collection of HTML fragments: a bold heading for
		/// each changed area, one line per changed field, and a non-breaking space closing each
		/// area. asKeys and asNames are read by the same index, so asNames needs at least as many
		/// entries as asKeys.
		/// </summary>
		public static Collection goChangeData(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, string[] asKeys, string[] asNames, string sClause, bool bProcess)
		{
			XmlDocument oXmlAreas = new XmlDocument();

			string sAreas = ClientValues.gsGetClientValue(oClientInfo, sTitle + "SelectChangeAreas");
			if (!oXmlAreas.loadXML(sAreas)) return null;

			string sTable;
			string sField;
			string sValue;
			string sName;
			string sEntity;
			string sFieldType;
			string sArray;
			string[] asArray;
			string sUpdate;
			string sOldValue;
			string sSqlValue;
			string sClauseAnd = String.Empty;
			int lRecordsAffected = 0;
			// Both the area XML and each area's field XML keep their dialog nodes under this path.
			string sParent = "//Call/Params/DlgParams";
            // sMask is declared outside the loops. It starts empty and keeps the last mask found
            // until a later checked "chkChange<key>_" node replaces it.
            string sMask = string.Empty;
			// Reused for every area and reloaded from that area's client value.
			XmlDocument newXmlFieldData = new XmlDocument();
			Collection oBackStatus = new Collection();
			// Translated labels used only in the status lines, for the values 0 and -1 and for the
			// affected-row count.
			string sYES = Dictionary.gsTranslate(oClientInfo, "Ja");
			string sNO = Dictionary.gsTranslate(oClientInfo, "Nein");
			string sUpdated = Dictionary.gsTranslate(oClientInfo, "Aktualisiert");

			//Write changes to Changelog
            Recordset oChangedRecords = null;
            // Stays null unless mGetRecords fills it with the tdAddresses rows behind customers,
            // suppliers or prospects. It is walked separately at the end under the Addresses
            // entity.
            Recordset oChangingRecords = null;
			// These three are set by mGetRecords only when a change log applies to the title. They
			// name the entity, main table and id column used when comparing records.
			string sEntityLog = null;
			string sMainTableLog = null;
			string sIDLog = null;

			// The snapshot has to be taken before any update so the later comparison sees old
			// against new rows. Without bProcess no snapshot is taken and both log loops below do
			// nothing.
			if (bProcess)
				oChangedRecords = mGetRecords(oClientInfo, sTitle, sClause, ref sEntityLog, ref sMainTableLog, ref sIDLog, ref oChangingRecords);

			string s;
			// The loop runs to lUbound inclusive, so the value returned by UBound is used as the
			// last valid index of asKeys.
			int lUbound = BasicFunctions.UBound(asKeys);
			for (int i = 0; i <= lUbound; i++)
			{
				// An area counts only when its checkbox node, named chkChange plus the key, reads
				// "-1". For example, key Price is selected by the node chkChangePrice.
				if (oXmlAreas.selectSingleNode(sParent + "/chkChange" + asKeys[i]).text == "-1")
				{
					// Each area's field values are stored as a separate client value named sTitle
					// + "Change" + key. An area whose value does not load as XML is skipped and
					// adds no status line.
					if (newXmlFieldData.loadXML(ClientValues.gsGetClientValue(oClientInfo, sTitle + "Change" + asKeys[i])))
					{	
						oBackStatus.Add("<B>" + asNames[i] + "</B>");

						// Checkbox nodes and value nodes are siblings under DlgParams and are
						// walked together in document order.
						XmlNodeList oFieldNodes = newXmlFieldData.selectSingleNode(sParent).childNodes();
						if (oFieldNodes != null)
						{
							// HIDDENID names the change task. It chooses the attribute entity
							// below and is passed as Task to the after-event.
							s = newXmlFieldData.selectSingleNode("//Call/Params/DlgParams/HIDDENID").text;
							foreach (XmlNode oNode in oFieldNodes)
							{
								// InStr returning 1 means the node name begins with the prefix. A
								// checked node such as chkChangePrice_SalesPrice sets sMask to
								// SalesPrice. Because the mask is set only when the checkbox is
								// reached, a value node is matched only if it comes after its
								// checkbox or shares the mask already held.
								if (
                                    (StringFunctions.InStr(1, oNode.nodeName, "chkChange" + asKeys[i] + "_", true) == 1) &&
                                    (oNode.text == "-1")
                                   )
                                    sMask = StringFunctions.Mid(oNode.nodeName, StringFunctions.Len("chkChange" + asKeys[i] + "_") + 1);

								// Mid from position 4 drops the first three characters, so a node
								// named txtSalesPrice yields SalesPrice and matches that mask.
								if (StringFunctions.Mid(oNode.nodeName, 4) == sMask)
								{
									sField = StringFunctions.Mid(oNode.nodeName, 4);
									sValue = oNode.text;
									// sOldValue holds the display text for the status line. It
									// starts as the entered value and may be replaced below by a
									// lookup description or a Yes/No label.
									sOldValue = sValue;

									// lEntity stays 0 for any task not listed, which sends the
									// field to the declared-field branch.
									int lEntity = 0;
									//Attributes
									switch (s)
									{
										case "ChangeProductAttributeValues":
											lEntity = 2000;
											break;
										case "ChangeAddressAttributeValues":
											lEntity = 1000;
											break;
										case "ChangeCustomersAttributeValues":
											lEntity = 1100;
											break;
										case "ChangeSuppliersAttributeValues":
											lEntity = 1200;
											break;
										case "ChangeProspectsAttributeValues":
											lEntity = 1400;
											break;
									}
									if (lEntity > 0)
									{
										sName = String.Empty;
										sEntity = String.Empty;
										sFieldType = String.Empty;

										// mbGetFieldDesc converts sValue in place to the SQL form
										// for the attribute type. The display text is then chosen
										// in order: a Yes/No label for type 4, an entity
										// description looked up with the raw entered value, or the
										// converted value for types 1 to 3. When no tdAttributes
										// row matches, nothing is updated and the status line
										// shows an empty name.
										if (mbGetFieldDesc(oClientInfo, lEntity, sField, ref sValue, ref sName, ref sEntity, ref sFieldType))
										{
											//Suchwerte anzeigen
											if (sFieldType == "4" && sOldValue == sValue && DataTypeFunctions.IsNumeric(sOldValue))
											{
												// The Yes/No label applies only when conversion left
												// the numeric text unchanged and that text is
												// exactly 0 or -1.
												if (sValue == "0")
													sOldValue = sNO;
												else if (sValue == "-1")
													sOldValue = sYES;
											}
											else if (Sys.Data.Extensions.bIsNotNullOrEmpty(sEntity))
												sOldValue = Entities.gsGetEntityDesc(oClientInfo, sEntity, sOldValue, 2);
											else if (sFieldType == "1" || sFieldType == "2" || sFieldType == "3")
												sOldValue = sValue;

											// The entity class chosen by lEntity writes the change
											// using the field name, the converted value and
											// sClause. Its returned count replaces
											// lRecordsAffected.
											if (bProcess == true)
											{
                                                switch (lEntity)
                                                {
                                                    case 1000:
                                                        lRecordsAffected = Addresses.lChangeAttributeValue(oClientInfo, sField, sValue, sClause);
                                                        break;
                                                    case 1100:
                                                        lRecordsAffected = Customers.lChangeAttributeValue(oClientInfo, sField, sValue, sClause);
                                                        break;
                                                    case 1200:
                                                        lRecordsAffected = Suppliers.lChangeAttributeValue(oClientInfo, sField, sValue, sClause);
                                                        break;
                                                    case 1400:
                                                        lRecordsAffected = Prospects.lChangeAttributeValue(oClientInfo, sField, sValue, sClause);
                                                        break;
                                                    case 2000:
                                                        lRecordsAffected = Products.lChangeAttributeValue(oClientInfo, sField, sValue, sClause);
                                                        break;
                                                }
											}
										}
									}
									else
									{
										// Ordinary fields are described by the wfFieldDeclaration
										// child named after the field. wfType and wfName are read
										// directly, while wfEntity, wfDescStmt and wfDescArray are
										// optional and default to empty.
										sFieldType = oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfType").text;
										sName = oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfName").text;
										if (oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfEntity") != null)
											sEntity = oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfEntity").text;
										else
											sEntity = "";
										if (oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfDescStmt") != null)
											sTable = oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfDescStmt").text;
										else
											sTable = "";
										if (oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfDescArray") != null)
										{
											sArray = oXmlFields.selectSingleNode("//wfFieldDeclaration/" + sField + "/wfDescArray").text;
											// wfDescArray is a semicolon list of labels indexed by
											// the numeric value. For "Off;On" and the value "-1",
											// Math.Abs gives index 1 and the label On.
											asArray = StringFunctions.Split(sArray, ";");
										}
										else
										{
											sArray = "";
											asArray = new string[0];
										}

										//Suchwerte anzeigen
										if (Sys.Data.Extensions.bIsNotNullOrEmpty(sEntity))
											sOldValue = Entities.gsGetEntityDesc(oClientInfo, sEntity, sValue, 2);

										// The array label overrides an entity description set just
										// above, and a description statement below overrides both.
										if (Sys.Data.Extensions.bIsNotNullOrEmpty(sArray) && DataTypeFunctions.IsNumeric(sValue))
											sOldValue = asArray[Math.Abs(Convert.ToInt16(sValue))];

										if (Sys.Data.Extensions.bIsNotNullOrEmpty(sTable))
										{
											// wfDescStmt is run as a complete SQL statement, and
											// the first column of its first row becomes the
											// display text. An empty result keeps the text chosen
											// earlier.
											Recordset rsValues = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sTable);
											if (rsValues != null)
											{
												if (!rsValues.EOF)
													sOldValue = rsValues.get_Fields(0).sValue;
												rsValues = null;
											}
										}


										// For type "1" fields whose display text is still the raw
										// number, 0 and -1 become the Yes/No labels. Other numbers
										// are shown as entered.
										if (sOldValue == sValue && DataTypeFunctions.IsNumeric(sValue) && sFieldType == "1")
										{
											if (sValue == "0")
												sOldValue = sNO;
											else if (sValue == "-1")
												sOldValue = sYES;
										}

										if (bProcess == true)
										{
											// The count is reset for each field and then summed
											// over every declared statement and sub-statement, so
											// the status line shows the total rows this field
											// touched.
											lRecordsAffected = 0;

											// A field may declare several wfUpdateStmt nodes, and
											// each runs in document order. With none, nothing runs
											// and the count stays 0.
											XmlNodeList oNodes = oXmlFields.selectNodes("//wfFieldDeclaration/" + sField + "/wfUpdateStmt");

											foreach (XmlNode oUpdate in oNodes)
											{
												string sStmtAdd = string.Empty;

												if (oUpdate.selectSingleNode("wfStmtAdd") != null)
													sStmtAdd = oUpdate.selectSingleNode("wfStmtAdd").text;
												// wfDeleteStatement, when present, takes the place
												// of wfMainStatement. wfStmtAdd is an optional extra
												// condition that is later joined with sClause.
												if (oUpdate.selectSingleNode("wfDeleteStatement") == null)
													sUpdate = oUpdate.selectSingleNode("wfMainStatement").text;
												else
													sUpdate = oUpdate.selectSingleNode("wfDeleteStatement").text;

												// The text $ChangeWebshop$ selects a built-in delete
												// or insert on tdwebshopproducts. Any other text is
												// treated as a statement template with placeholders.
												switch (sUpdate)
												{
													case "$ChangeWebshop$":
														sStmtAdd = sClause.gsClauseAnd(sStmtAdd);
														// The value "0" removes the links of the selected
														// products. Any other value inserts the missing
														// links with WebshopID 1, and the not exists test
														// stops already linked products from being inserted
														// again. When the joined condition is empty, the
														// delete has no WHERE clause and acts on every
														// joined row.
														if (sValue == "0")
														{
															sUpdate = "delete tdwebshopproducts "
																+ " from tdwebshopproducts"
																+ " inner join tdproducts "
																+ " on tdwebshopproducts.ProductID = tdproducts.ProductID ";
															if (Sys.Data.Extensions.bIsNotNullOrEmpty(sStmtAdd))
																sUpdate += " where " + sStmtAdd;
														}
														else
														{
															sUpdate = "insert tdwebshopproducts(WebshopID, ProductID)";
															sUpdate += "select 1,ProductID"
																+ " From tdproducts"
																+ " where ";
															if (Sys.Data.Extensions.bIsNotNullOrEmpty(sStmtAdd)) 
															{
																sUpdate += sStmtAdd;
																sUpdate += " AND ";
															}
															sUpdate += " not exists(select ProductID from tdwebshopproducts"
																+ " where tdwebshopproducts.ProductID = tdproducts.ProductID)";
														}
														// Placeholders are replaced after the statement is
														// assembled, so they also work inside the declared
														// extra condition.
														sUpdate = StringFunctions.Replace(sUpdate, "$DivisionNr", oClientInfo.oClientProperties.lDivisionNr, true);
														sUpdate = StringFunctions.Replace(sUpdate, "$Database", oClientInfo.oClientProperties.get_sCurrentDatabase(false), true);
														sUpdate = StringFunctions.Replace(sUpdate, "$Language", oClientInfo.oClientProperties.sCurrentLanguage, true);
														sUpdate = StringFunctions.Replace(sUpdate, "$User", oClientInfo.oClientProperties.sCurrentUser, true);
														// With an empty value and a field type above 0,
														// nothing runs and the count is set to 0.
														if (Sys.Data.Extensions.bIsNullOrEmpty(sValue) && Convert.ToInt16(sFieldType) > 0)
															lRecordsAffected = 0;
														else
															lRecordsAffected += DataMethods2.glDBExecute(oClientInfo, sUpdate);

														break;
                                                    default:
                                                        // The value is formatted by field type before it
                                                        // goes into the template. Type 0 and unknown types
                                                        // use gsStr2Sql, type 1 an integer conversion, type
                                                        // 2 gcCCur then Str, and type 3 gsDate2Sql.
                                                        switch (sFieldType)
                                                        {
                                                            case "0":
                                                                sSqlValue = DataTools.gsStr2Sql(sValue);
                                                                break;
                                                            case "1":
                                                                sSqlValue = Convert.ToString(DataTypeFunctions.glCInt(sValue));
                                                                break;
                                                            case "2":
                                                                sSqlValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sValue));
                                                                break;
                                                            case "3":
                                                                sSqlValue = DataTools.gsDate2Sql(sValue);
                                                                break;
                                                            default:
                                                                sSqlValue = DataTools.gsStr2Sql(sValue);
                                                                break;
                                                        }
                                                        // $stmt becomes WHERE plus sClause joined with the
                                                        // extra condition, $andstmt becomes AND plus sClause
                                                        // alone, and $1 becomes the formatted value. For
                                                        // example, the template "update tdProducts set
                                                        // Price=$1 $stmt" with type 1, value 5 and a joined
                                                        // condition of GroupID=2 becomes "update tdProducts
                                                        // set Price=5 WHERE GroupID=2".
                                                        sStmtAdd = sClause.gsClauseAnd(sStmtAdd);
                                                        sStmtAdd = BasicFunctions.IIf(Sys.Data.Extensions.bIsNotNullOrEmpty(sStmtAdd), "WHERE " + sStmtAdd, "");
                                                        sClauseAnd = BasicFunctions.IIf(Sys.Data.Extensions.bIsNotNullOrEmpty(sClause), "AND " + sClause, "");
                                                        sUpdate = StringFunctions.Replace(sUpdate, "$1", sSqlValue, true);
                                                        sUpdate = StringFunctions.Replace(sUpdate, "$stmt", sStmtAdd, true);
                                                        sUpdate = StringFunctions.Replace(sUpdate, "$andstmt", sClauseAnd, true);
                                                        sUpdate = StringFunctions.Replace(sUpdate, "$DivisionNr", oClientInfo.oClientProperties.lDivisionNr, true);
                                                        sUpdate = StringFunctions.Replace(sUpdate, "$Database", oClientInfo.oClientProperties.get_sCurrentDatabase(false), true);
                                                        sUpdate = StringFunctions.Replace(sUpdate, "$Language", oClientInfo.oClientProperties.sCurrentLanguage, true);
                                                        sUpdate = StringFunctions.Replace(sUpdate, "$User", oClientInfo.oClientProperties.sCurrentUser, true);
                                                        lRecordsAffected += DataMethods2.glDBExecute(oClientInfo, sUpdate);

                                                        // After each executed template, the
                                                        // FastChange/ChangeData after-event is raised with
                                                        // the task, field, formatted value, declaration
                                                        // node, final statement and clause. It is not raised
                                                        // for the webshop marker or for attribute changes.
                                                        DynamicObject Param = new DynamicObject();
                                                        Param.set_Prop("Title", sTitle);
                                                        Param.set_Prop("Task", s);
                                                        Param.set_Prop("FieldName", sField);
                                                        Param.set_Prop("NewFieldValue", sSqlValue);
                                                        Param.set_Prop("Stmt", oUpdate);
                                                        Param.set_Prop("FieldUpdateStmt", sUpdate);
                                                        Param.set_Prop("Clause", sClause);

                                                        SysEvents.gbRaiseAfterEventObject(oClientInfo, "FastChange", "ChangeData", "", Param);

                                                        // Any exception while reading wfSubStatement is
                                                        // swallowed and leaves it empty. A declaration
                                                        // without a sub-statement therefore runs only its
                                                        // main statement.
                                                        string sSubStatement = "";
                                                        try
                                                        {
                                                            sSubStatement = oUpdate.selectSingleNode("wfSubStatement").text;
                                                        }
                                                        catch {}

                                                        if (Sys.Data.Extensions.bIsNotNullOrEmpty(sSubStatement))
                                                        {
                                                            // The sub-statement replaces $1, $stmt and the
                                                            // client placeholders but not $andstmt. It runs
                                                            // after the event, and its count adds to the field
                                                            // total.
                                                            sUpdate = sSubStatement;
                                                            sUpdate = StringFunctions.Replace(sUpdate, "$1", sSqlValue, true);
                                                            sUpdate = StringFunctions.Replace(sUpdate, "$stmt", sStmtAdd, true);
                                                            sUpdate = StringFunctions.Replace(sUpdate, "$DivisionNr", oClientInfo.oClientProperties.lDivisionNr, true);
                                                            sUpdate = StringFunctions.Replace(sUpdate, "$Database", oClientInfo.oClientProperties.get_sCurrentDatabase(false), true);
                                                            sUpdate = StringFunctions.Replace(sUpdate, "$Language", oClientInfo.oClientProperties.sCurrentLanguage, true);
                                                            sUpdate = StringFunctions.Replace(sUpdate, "$User", oClientInfo.oClientProperties.sCurrentUser, true);
                                                            lRecordsAffected += DataMethods2.glDBExecute(oClientInfo, sUpdate);
                                                        }
                                                        break;
                                                }
											}
										}
									}
									// One line per matched field: the translated name, the display
									// text and, when processing, the italic affected-row count
									// after the translated sUpdated label.
									oBackStatus.Add(Dictionary.gsTranslate(oClientInfo, sName) + ": " + sOldValue + (bProcess == true ? " <I>(" + sUpdated + ": " + lRecordsAffected + ")</I>" : ""));
								}
							}
							// A non-breaking space entry separates areas in the returned list. It
							// is added even when no field of the area matched.
							oBackStatus.Add("&nbsp;");
						}
					}
				}
			}

			// This stamp holds the current time and user in SQL form. It is written only to
			// records whose comparison produced a description.
			string sSetChangeLog = "ChangeDate=" + DateTime.Now.gs2Sql(true) + ",ChangeUser=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
			if (oChangedRecords != null)
			{
				// Each snapshot row is re-read by its id from the main table after all updates,
				// and rows that no longer exist are skipped. gbWriteChangeLogChange compares the
				// old row with the new row and fills sDescriptions. Only a non-empty result sets
				// the change stamp, so untouched records keep their earlier stamp.
				while (!oChangedRecords.EOF)
				{
					int recID = oChangedRecords.get_Item(sIDLog).lValue;
					Recordset oChangesNew = DataMethods.grsGetDBRecordset(oClientInfo, "*", sMainTableLog, sIDLog + "=" + recID);
					if (!oChangesNew.EOF)
					{
						string sDescriptions = null;
						ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, sEntityLog, recID.ToString(), "", oChangedRecords, oChangesNew, oClientInfo.oClientProperties.sCurrentUser, ref sDescriptions);
						if (!string.IsNullOrEmpty(sDescriptions))
							DataMethods2.glDBUpdate(oClientInfo, sMainTableLog, sSetChangeLog, sIDLog + "=" + recID);
					}
					oChangedRecords.MoveNext();
				}
			}

			if (oChangingRecords != null)
			{
				// Address rows taken for customers, suppliers or prospects are compared the same
				// way, always under the Addresses entity with tdAddresses and AddressID.
				while (!oChangingRecords.EOF)
				{
					int recID = oChangingRecords.get_Item("AddressID").lValue;
					Recordset oChangesNew = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" + recID);
					if (!oChangesNew.EOF)
					{
						string sDescriptions = null;
						ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Addresses", recID.ToString(), "", oChangingRecords, oChangesNew, oClientInfo.oClientProperties.sCurrentUser, ref sDescriptions);
						if (!string.IsNullOrEmpty(sDescriptions))
							DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sSetChangeLog, "AddressID=" + recID);
					}
					oChangingRecords.MoveNext();
				}
			}

			return oBackStatus;
		}

		/// <summary>
		/// Builds a filter fragment from dialog parameters for the attributes of one entity, adding
		/// one condition per attribute that has a usable value. Values are read from sParams by
		/// control prefix: chk for type 4, cbo for type 5 and txt for all others. Columns are named
		/// Attr_ plus the attribute name, and the result is empty when no value applies.
		/// </summary>
		internal static String fsGetAttributeClause(ClientInfo oClientInfo, int lEntity, String sParams)
		{
			string sClause = string.Empty;
			string sField = "AttributeName,AttributeType,FieldLength";

			FastRecordset rsDesc = DataMethods.gfrsGetFastRecordset(oClientInfo, sField, "tdAttributes", msAttributeClause(oClientInfo, lEntity));

			string sName;
			string sValue;
			int lType;
			int lLength;

			while (!rsDesc.EOF)
			{
				sName = rsDesc[0].sValue;
				lType = rsDesc[1].lValue;
				lLength = rsDesc[2].lValue;

				// A FieldLength below 1 falls back to 255 for the length-based gs2Sql conversions
				// below.
				if (lLength < 1) lLength = 255;
				switch (lType)
				{
					case 1:		//Integer
                        sValue = XmlFunctions.gsGetXMLText(sParams, "txt" + sName, "");
                        // Non-numeric input adds no condition. Numeric input is rewritten through
                        // an integer conversion before it is compared.
                        if (DataTypeFunctions.IsNumeric(sValue))
                        {
                            sValue = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sValue));
                            sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + "=" + sValue);
                        }
                        break;
					case 2:		//Currency
						sValue = XmlFunctions.gsGetXMLText(sParams, "txt" + sName, "");
                        if (DataTypeFunctions.IsNumeric(sValue))
                        {
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sValue));
                            sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + "=" + sValue);
                        }
						break;
					case 3:		//Date
						sValue = XmlFunctions.gsGetXMLText(sParams, "txt" + sName, "");
						DateTime dt = DataTypeFunctions.gdtCDate(sValue);
                        // Only a date later than DateTime.MinValue adds a condition.
                        if (dt > DateTime.MinValue)
                        {
                            sValue = Sys.Data.Extensions.gs2Sql(dt);
                            sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + "=" + sValue);
                        }
						break;
					case 4:		//Boolean
						sValue = XmlFunctions.gsGetXMLText(sParams, "chk" + sName, "");
						// The checkbox text is converted to a boolean and then an integer, and
						// only a non-zero result adds a condition. An unchecked box therefore
						// never filters for false values.
						sValue = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(DataTypeFunctions.gbCBool(sValue)));
						if (!string.IsNullOrEmpty(sValue) && sValue != "0")
							sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + "=" + sValue);
						break;
					case 5:		//Combobox
						sValue = XmlFunctions.gsGetXMLText(sParams, "cbo" + sName, "");
						if (!string.IsNullOrEmpty(sValue))
						{
							sValue = sValue.gs2Sql(lLength);
							sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + "=" + sValue);
						}
						break;
					// Memo and OLE attributes are compared with like instead of =. This method
					// adds no wildcard characters itself.
					case 7:		//Memo Field
					case 8:		//OLE Object
						sValue = XmlFunctions.gsGetXMLText(sParams, "txt" + sName, "");
						if (!string.IsNullOrEmpty(sValue))
						{
							sValue = sValue.gs2Sql(lLength);
							sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + " like " + sValue);
						}
						break;
					case 9:		//Entity Combobox
						sValue = XmlFunctions.gsGetXMLText(sParams, "txt" + sName, "");
						if (!string.IsNullOrEmpty(sValue))
						{
							sValue = sValue.gs2Sql(lLength);
							sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + "=" + sValue);
						}
						break;
					default:	//Standard String
						sValue = XmlFunctions.gsGetXMLText(sParams, "txt" + sName, "");
						if (!string.IsNullOrEmpty(sValue))
						{
							sValue = sValue.gs2Sql(lLength);
							sClause = DataTools.gsClauseAnd(sClause, "Attr_" + sName + "=" + sValue);
						}
						break;
				}

				rsDesc.MoveNext();
			}
			return sClause;
		}


		/// <summary>
		/// Looks up one attribute of the entity by AttributeName in tdAttributes. On a match it
		/// fills the description, entity and type through the ref parameters, rewrites sFieldValue
		/// into the SQL form for the type and returns true. With no matching row it returns false
		/// and leaves every ref parameter unchanged.
		/// </summary>
		private static bool mbGetFieldDesc(ClientInfo oClientInfo, int lEntity, string sAttribute, ref string sFieldValue, ref string sAttributeDesc, ref string sFieldEntity, ref string sFieldTyp)
		{
			string sField;
			string sTable;
			string sClause;

			sField = "AttributeDesc,FieldEntity,AttributeType,FieldLength";
			sTable = "tdAttributes";
			sClause = msAttributeClause(oClientInfo, lEntity);
			sClause = sClause.gsClauseAnd("tdAttributes.AttributeName =" + sAttribute.gs2Sql());
            Recordset oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, sField, sTable, sClause);
			if (!oRecordset.EOF)
			{
				sAttributeDesc = oRecordset.get_Item("AttributeDesc").sValue;
				sFieldEntity = oRecordset.get_Item("FieldEntity").sValue;
				sFieldTyp = oRecordset.get_Item("AttributeType").sValue;

				// Type 1 is converted as an integer, 2 as currency through Str, 3 as a date, and 4
				// as a boolean turned into an integer. Any other type goes through gs2Sql with the
				// row's FieldLength.
				switch (sFieldTyp)
				{
					case "1":
						sFieldValue = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sFieldValue));
						break;
					case "2":
                        sFieldValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sFieldValue));
						break;
					case "3":
                        DateTime dt = DataTypeFunctions.gdtCDate(sFieldValue);
                        sFieldValue = dt.gs2Sql();
						break;
					case "4":
						sFieldValue = DataTypeFunctions.glCInt(DataTypeFunctions.gbCBool(sFieldValue)).ToString();
						break;
					default:
						int lLength = oRecordset.get_Item("FieldLength").lValue;
						sFieldValue = sFieldValue.gs2Sql(lLength);
						break;
				}
				return true;
			}
			else
				return false;
		}

		/// <summary>
		/// Maps the entity number to the class that supplies its tdAttributes filter: 1000
		/// Addresses, 1100 Customers, 1200 Suppliers, 1400 Prospects and 2000 Products. Any other
		/// number returns an empty string, which callers pass on as the clause.
		/// </summary>
		private static String msAttributeClause(ClientInfo oClientInfo, int lEntity)
		{
			switch (lEntity)
			{
				case 1000:
					return Addresses.sAttributeClause(oClientInfo);
				case 1100:
					return Customers.sAttributeClause(oClientInfo);
				case 1200:
					return Suppliers.sAttributeClause(oClientInfo);
				case 1400:
					return Prospects.sAttributeClause(oClientInfo);
				case 2000:
					return Products.sAttributeClause(oClientInfo);
			}
			return string.Empty;
		}

		/// <summary>
		/// Returns the attribute definitions of one entity ordered by AttributeDesc, including
		/// every column the lookup methods above read.
		/// </summary>
		public static Recordset grsAttributeRecordset(ClientInfo oClientInfo, int lEntity)
		{
			string sField = "AttributeName,AttributeDesc,AttributeType,FieldLength,FieldEntity";
			return DataMethods.grsGetDBRecordset(oClientInfo, sField, "tdAttributes", msAttributeClause(oClientInfo, lEntity), "", "AttributeDesc");
		}

        /// <summary>
        /// Chooses the change-log target from sTitle and loads the rows matching sClause before any
        /// change. It does so only when both the general property Log_ plus the title and the
        /// entity's change log are on. The entity name, main table and id column come back through
        /// the ref parameters. An unknown title returns null and leaves every ref value untouched.
        /// </summary>
        private static Recordset mGetRecords(ClientInfo oClientInfo, string sTitle, string sClause, ref string sEntity, ref string sMainTable, ref string sId, ref Recordset rsOldAddresses) 
        {
            string sClauseAttr = null;
            Recordset Data = null;

            switch (sTitle)
            {
                case "fastchange_products":
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Log_fastchange_products"))
                    {
                        if (ChangeLogMethods.gbChangeLog(oClientInfo, 2000))
                        {
                            sEntity = "Products";
                            sMainTable = "tdProducts";
                            sId = "ProductID";
                            Data = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProducts", sClause);
                        }
                    }
                    break;
                case "fastchange_addresses":
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Log_fastchange_addresses"))
                    {
                        if (ChangeLogMethods.gbChangeLog(oClientInfo, 1000))
                        {
                            sEntity = "Addresses";
                            sMainTable = "tdAddresses";
                            sId = "AddressID";
                            Data = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", sClause);
                        }
                    }
                    break;
                case "fastchange_customers":
                    // For customers, suppliers and prospects, sClauseAttr selects the address rows
                    // of the records matching sClause. It is built whether or not that entity's
                    // own log is on.
                    if (string.IsNullOrEmpty(sClause))
                        sClauseAttr = "AddressID IN (SELECT AddressID FROM tdCustomers)";
                    else
                        sClauseAttr = "AddressID IN (SELECT AddressID FROM tdCustomers WHERE " + sClause + ")";
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Log_fastchange_customers"))
                    {
                        if (ChangeLogMethods.gbChangeLog(oClientInfo, 1100))
                        {
                            sEntity = "Customers";
                            sMainTable = "tdCustomers";
                            sId = "CustomerID";
                            // Only the customer columns are loaded. The join lets sClause refer to
                            // columns of either table.
                            Data = DataMethods.grsGetDBRecordset(oClientInfo, "tdCustomers.*", "tdCustomers INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID", sClause);
                        }
                    }
                    break;
                case "fastchange_suppliers":
                    if (string.IsNullOrEmpty(sClause))
                        sClauseAttr = "AddressID IN (SELECT AddressID FROM tdSuppliers)";
                    else
                        sClauseAttr = "AddressID IN (SELECT AddressID FROM tdSuppliers WHERE " + sClause + ")";
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Log_fastchange_suppliers"))
                    {
                        if (ChangeLogMethods.gbChangeLog(oClientInfo, 1200))
                        {
                            sEntity = "Suppliers";
                            sMainTable = "tdSuppliers";
                            sId = "SupplierID";
                            Data = DataMethods.grsGetDBRecordset(oClientInfo, "tdSuppliers.*", "tdSuppliers INNER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID", sClause);
                        }
                    }
                    break;
                case "fastchange_prospects":
                    if (string.IsNullOrEmpty(sClause))
                        sClauseAttr = "AddressID IN (SELECT AddressID FROM tdProspects)";
                    else
                        sClauseAttr = "AddressID IN (SELECT AddressID FROM tdProspects WHERE " + sClause + ")";
                    if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Log_fastchange_prospects"))
                    {
                        if (ChangeLogMethods.gbChangeLog(oClientInfo, 1400))
                        {
                            sEntity = "Prospects";
                            sMainTable = "tdProspects";
                            sId = "ProspectID";
                            Data = DataMethods.grsGetDBRecordset(oClientInfo, "tdProspects.*", "tdProspects INNER JOIN tdAddresses ON tdProspects.AddressID = tdAddresses.AddressID", sClause);
                        }
                    }
                    break;
            }
            // The address snapshot is taken whenever the address log settings are on, independent
            // of the entity's own log. Titles for products and addresses never set sClauseAttr, so
            // they skip this step.
            if (!string.IsNullOrEmpty(sClauseAttr) && GeneralProperties.gbGetGeneralProperty(oClientInfo, "Log_fastchange_addresses") && ChangeLogMethods.gbChangeLog(oClientInfo, 1000))
                rsOldAddresses = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", sClauseAttr);

            return Data;
        }

    }
}
