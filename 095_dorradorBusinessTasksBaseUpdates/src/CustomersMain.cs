/*
 * Saves a customer in tdCustomers and then raises a workflow event describing the save. An
 * existing record (non-empty sRecordID) passes a uniqueness check, VAT-number validation and a
 * permission check on customer-number changes before an update expression is built from
 * tablecustomers.xml. A new record passes VAT validation and may receive an automatically
 * formatted customer number, which is written back into sXmlNewValues. It is then inserted with
 * the next ID under the address in sNewParentID, with uniqueness checked before and after the
 * insert. Both paths end at the same event code: 400 for a new customer, 450 for an update. Each
 * failure adds a warning or returns false before the event is raised.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Workflow;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;

// ------------------------------------------------------------
// Klasse : CustomersMain
//
// Update-Routine für Tabelle tdCustomers
// ------------------------------------------------------------

namespace dorrador.BusinessTasks.Base.Updates.Addresses
{
	public class CustomersMain : IBaseUpdate
    {
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
            {
			string sRecordID, sErrMsg, sExpr, sFields, sValues;

			sErrMsg = "";
			sExpr = "";
			sFields = "";
			sValues = "";
			sRecordID = oUpdate.sRecordID;

			// Update eines bestehenden Kunden ---------------------------------
			if (Extensions.bIsNotNullOrEmpty(sRecordID))
				{
				if (!Entities.gbCheckUnique(oClientInfo, "Customers", sRecordID, oUpdate.sXmlNewValues, ref sErrMsg))
					{
					oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
					}
				// Runs before the expression is built because Common.bValidateVATNumber can
				// rewrite the txtEUVATNumber element of sXmlNewValues.
				if (!Common.bValidateVATNumber(oClientInfo, oUpdate)) return false;

				// validate update values
				if (!mbCheckUpdateValues(oClientInfo, oUpdate, ref sErrMsg))
					{
					oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
					}

				// Built only after all three checks have passed. An empty sExpr means no field
				// changed; the workflow event is still raised in that case.
				if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues,
					oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/addresses/tablecustomers.xml", 
					ref sExpr, ref sErrMsg, true, -1))
					{
					sErrMsg = dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData
						.gsGetUpdateErrorMessage(oClientInfo, "tdCustomers", sErrMsg);
					oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
					}

				if (Extensions.bIsNotNullOrEmpty(sExpr))
					{
					sExpr = sExpr + ",ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
					sExpr = sExpr + ",ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);

					// if EUVATNumber has been changed, the field EUVATCheckID is cleared
					// , so that the field can be updated by service 'UpdateEUVATCheckID'
					string sOrigEUVATNumber = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "txtEUVATNumber", "");
					// Any textual difference, including clearing the number, resets EUVATCheckID.
					string sNewEUVATNumber = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEUVATNumber", "");
					if (sOrigEUVATNumber != sNewEUVATNumber) sExpr += ",EUVATCheckID=NULL";
					}

				if (Extensions.bIsNotNullOrEmpty(sExpr))
					{
					oUpdate.bReload = true;
					// Exactly one affected row is required. Otherwise false is returned without a
					// warning and no workflow event is raised.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sExpr, "CustomerID="
										+ DataTypeFunctions.glCInt(sRecordID)) != 1)
						return false;
					}
			}
			// Neuanlage eines Kunden ---------------------------------------
			else
			{
				// Validated first on this path too, so the autonumber logic and the insert both
				// see the possibly rewritten VAT value.
				if (!Common.bValidateVATNumber(oClientInfo, oUpdate)) return false;

				// handle autonumber
				bool bAutoNumbering = GeneralProperties
					.gbGetGeneralProperty(oClientInfo, "BaseCustomers_AutoCustomerNumber");
				if (bAutoNumbering)
                    {
                    // The number is chosen in this order: the one typed in the dialog, then the
                    // web-shop template property, then "*", which asks the formatter to generate
                    // one. For example, an empty dialog field and an empty template become "*"
                    // before formatting.
                    string sCustomerBaseNumber = XmlFunctions.gsGetXMLText(
                        oUpdate.sXmlNewValues, "txtCustomerNumber", "");
                    string sOldCustomerNumber = sCustomerBaseNumber;
                    if (Extensions.bIsNullOrEmpty(sCustomerBaseNumber))
                        sCustomerBaseNumber = GeneralProperties.gsGetGeneralProperty(
                            oClientInfo, "Template_WebshopCustomerNumber");
                    if (Extensions.bIsNullOrEmpty(sCustomerBaseNumber))
                        sCustomerBaseNumber = "*"; // empty or no web-shop customer number ==> be generated automatically
                    sCustomerBaseNumber = BaseNumberFormat.gsFormatBaseNumberNew(
                        oClientInfo, sCustomerBaseNumber, "Customers");
					if (Extensions.bIsNullOrEmpty(sCustomerBaseNumber)) 
					{
						oClientInfo.oErrors.bAdd(0, 
						   Dictionary.gsTranslate(oClientInfo, "Die Kundennummer konnte nicht formatiert werden !"), "",
							 dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
						return false;
					}
					// sOldCustomerNumber keeps the dialog value, so the XML is rewritten only when
					// formatting or a fallback produced something different. The insert expression
					// below reads the number from this XML.
					if (sCustomerBaseNumber != sOldCustomerNumber)
                        {
					    // Update XML-Values
					    try
					    {
						    XmlDocument oNewDoc = new XmlDocument();
						    oNewDoc.loadXML(oUpdate.sXmlNewValues);
					        XmlNode oCustomerNumberNode = oNewDoc.selectSingleNode
								("//DlgParams/txtCustomerNumber");
					        // A dialog without a txtCustomerNumber element gets one appended to
					        // the document element.
					        if (oCustomerNumberNode == null)
					        {
					            oCustomerNumberNode = oNewDoc.createElement("txtCustomerNumber");
					            oCustomerNumberNode = oNewDoc.documentElement.appendChild
						            (oCustomerNumberNode);
					        }
					        oCustomerNumberNode.text = sCustomerBaseNumber;
					        oUpdate.sXmlNewValues = oNewDoc.xml;
                        }
					    catch (System.Exception)
						    {
						    // ignore
						    sErrMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, 
							    "Interner Fehler beim Setzen der automatisch ermittelten Kundennummer.");
						    // The warning is recorded but the method does not return, so the
						    // insert below proceeds with sXmlNewValues unchanged.
						    oClientInfo.oErrors.bAdd(0, sErrMsg, "", 
							    dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
						    };
				        }
				    }

			// Builds matching column and value lists for the insert from the possibly rewritten
			// sXmlNewValues.
			if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, 
				oUpdate.sAppPath + "/ie50/base/addresses/tablecustomers.xml", ref sFields, ref sValues, 
				ref sErrMsg, true, -1))
					{
					sErrMsg = dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData
						.gsGetUpdateErrorMessage(oClientInfo, "tdCustomers", sErrMsg);
					oClientInfo
						.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
					}

				int lPID = DataTypeFunctions.glCInt(oUpdate.sNewParentID);
				// A parent ID that converts to 0 is rejected, since the customer row would have no
				// AddressID.
				if (lPID == 0)
					{
					sErrMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, 
						"Interner Fehler beim Speichern, AdressenID fehlt !");
					oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
					}

				if (Extensions.bIsNotNullOrEmpty(sFields))
					{
					// Creation fields are appended only when the built field list does not already
					// name them. InStr returning 0 means not found.
					if (StringFunctions.InStr(1, sFields, "CreationDate", true) == 0)
						{
						sFields = sFields + ",CreationDate";
						sValues = sValues + "," + DataTools.gsDateTime2Sql(System.DateTime.Now);
						}
					if (StringFunctions.InStr(1, sFields, "CreationUser", true) == 0)
						{
						sFields = sFields + ",CreationUser";
						sValues = sValues + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
						}
					oUpdate.bReload = true;
					}

				if (Extensions.bIsNotNullOrEmpty(sFields))
					{
					sRecordID = DataTypeFunctions.gsCStr(RecordID.glGetNextRecordID(oClientInfo, "tdCustomers"));
					// The uniqueness check runs with the ID the row is about to receive.
					if (!Entities.gbCheckUnique(oClientInfo, "Customers", sRecordID, 
						oUpdate.sXmlNewValues, ref sErrMsg))
						{
						oClientInfo.oErrors.bAdd(0, sErrMsg, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
						return false;
						}
					sExpr = "INSERT INTO tdCustomers(CustomerID,AddressID,"
							+ sFields + ")" + "VALUES (" + sRecordID + "," + lPID + "," + sValues + ")";
					if (DataMethods2.glDBExecute(oClientInfo, sExpr) == 1)
						{ oUpdate.sNewRecordID = sRecordID; }
					else
						{ return false; }
					// Repeats the check once the row exists. A failure here returns false after
					// sNewRecordID has already been set, and the workflow event is skipped.
					if (!Entities.gbCheckUnique(oClientInfo, "Customers", sRecordID, 
						oUpdate.sXmlNewValues, ref sErrMsg))
						{ //check for duplicates after the insert
						oClientInfo.oErrors.bAdd(0, sErrMsg, "", 
							dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
						return false;
						}
					}
				}
			// workflow event 400 for new customer or 450 after customer update
			// passes CustomerGroup, Country and Postalcode so that mandatory fields 
			// can be filled with values that depend on them
			DynamicObject oWfParams = new DynamicObject();
			oWfParams.set_Prop("EntityName", "Customers");
			// RecordID starts as sRecordID and is replaced by sNewRecordID for a new customer.
			// Group, country and postal code are read from sXmlNewValues after any rewriting
			// above.
			oWfParams.set_Prop("RecordID", oUpdate.sRecordID);
			oWfParams.set_Prop("CustomerGroup", XmlFunctions.gsGetXMLText(
				oUpdate.sXmlNewValues, "cboCustomerGroup", ""));
			oWfParams.set_Prop("Country", XmlFunctions.gsGetXMLText(
				oUpdate.sXmlNewValues, "cboCountry", ""));
			oWfParams.set_Prop("PostalCode", XmlFunctions.gsGetXMLText(
				oUpdate.sXmlNewValues, "txtPostalCode", ""));
			// The same emptiness test as the branch above picks the event. A new customer gets
			// event 400 with sNewRecordID, which this method sets only when the insert succeeded.
			if (string.IsNullOrEmpty(oUpdate.sRecordID))
				{ // new record
				oWfParams.set_Prop("RecordID", oUpdate.sNewRecordID);
				WorkflowEvents.gbRaiseWorkflowEvent
					(oClientInfo, 400, oWfParams);
				}
			else
				{ // update of record
				// For updates, the previous group, country and postal code are added so the old
				// and new values can be compared.
				oWfParams.set_Prop("CustomerGroupOld", XmlFunctions.gsGetXMLText(
					oUpdate.sXmlOrigValues, "cboCustomerGroup", ""));
				oWfParams.set_Prop("CountryOld", XmlFunctions.gsGetXMLText(
					oUpdate.sXmlOrigValues, "cboCountry", ""));
				oWfParams.set_Prop("PostalCodeOld", XmlFunctions.gsGetXMLText(
					oUpdate.sXmlOrigValues, "txtPostalCode", ""));
				WorkflowEvents.gbRaiseWorkflowEvent
					(oClientInfo, 450, oWfParams);
				// 450 after customer update
				}
			return true;
			}

		private bool mbCheckUpdateValues(ClientInfo oClientInfo, BaseUpdateInfo oUpdate, 
			ref string sMsg)
		{
			// If the permission is granted the number may change freely. Otherwise any textual
			// difference between the original and new txtCustomerNumber, including clearing it, is
			// rejected. The message goes back through sMsg for the caller to report.
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "ChangeCustomerNumber", "", "Ändern von Kundennummern")) 
			{ // changes of customer numbers is only allowed when the specific permission is granted
				string sOrigCustNo = dorrador.Sys.Xml.XmlFunctions.
					gsGetXMLText(oUpdate.sXmlOrigValues, "txtCustomerNumber", "");
				string sNewCustNo = dorrador.Sys.Xml.XmlFunctions.
					gsGetXMLText(oUpdate.sXmlNewValues, "txtCustomerNumber", "");
				if (sOrigCustNo != sNewCustNo)
				{
					sMsg = Dictionary.gsTranslate(oClientInfo, 
						"Sie haben nicht die Berechtigung, Kundennummern zu ändern.");
					return false;
				}
			}
			return true;
		}
	}
}
