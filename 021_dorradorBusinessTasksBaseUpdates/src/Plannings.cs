/*
 * Saves a resource planning record from form XML. With a record ID it compares the original and
 * new values against the table definition file and updates that row. Without one it requires a
 * description, creates the planning, writes the remaining new values onto the created row, returns
 * the new ID and asks for a reload. When building the update expression fails, the error is added
 * to the client's error list and false is returned.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.BusinessTasks.Resources;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Resources
{
	public class Plannings : IBaseUpdate
	{
		#region IBaseUpdate-Members

		public bool gbBaseUpdate(ClientInfo oClientInfo,
			BaseUpdateInfo oUpdate)
		{
			// An empty record ID means the form holds a new planning; otherwise it is the key of
			// an existing row.
			string gsRecordID = oUpdate.sRecordID;
			string gsErrDescr = "";
			string gsDBUpdate = "";
			string gsXmlNewValues;
			Planning oPlanning = new Planning();

			if (gsRecordID.bIsNotNullOrEmpty())
			{
				// The SET expression comes from comparing original and new XML using the column
				// definitions file; an empty result means nothing changed, so no update runs.
				if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo,
					oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues,
					oUpdate.sAppPath + @"/ie50/base/Resources/tableResourcePlannings.xml",
					ref gsDBUpdate, ref gsErrDescr,
					true, -1))
				{
					oClientInfo.oErrors.bAdd(0, gsErrDescr, "", wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				if (gsDBUpdate.bIsNotNullOrEmpty())
				{
					// Exactly one row must be affected; any other count fails the save without
					// adding an error here.
					if (DataMethods2.glDBUpdate(oClientInfo,
						"tdResourcePlannings",
						gsDBUpdate,
						"PlanningID=" + DataTypeFunctions.glCInt(gsRecordID).ToString()) != 1) return false;
				}
			}
			else
			{
				gsXmlNewValues = oUpdate.sXmlNewValues;

				// The description is the only field checked before creation.
				if (XmlFunctions.gsGetXMLText(gsXmlNewValues, "txtPlanningDesc").bIsNullOrEmpty())
				{
					gsErrDescr = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Bezeichnung an.");
					oClientInfo.oErrors.bAdd(0, gsErrDescr, "", wfEnumErrorTypes.wfErrorTypeError, 0);
					return false;
				}

				int giNewPlanningID = ToolFunctions.glCreatePlanning(
					oClientInfo,
					XmlFunctions.gsGetXMLText(gsXmlNewValues, "txtPlanningDesc"),
					DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(gsXmlNewValues, "cboPlanningTypeID")));

				// A returned ID of zero or less counts as a failed creation.
				if (giNewPlanningID > 0)
				{
					// Comparing against an empty original set makes every new field count as
					// changed, so all mapped columns get written onto the freshly created row.
					if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo,
						"<Values></Values>",
						oUpdate.sXmlNewValues,
						oUpdate.sAppPath + @"/ie50/base/Resources/tableResourcePlannings.xml",
						ref gsDBUpdate, ref gsErrDescr,
						true, -1))
					{
						oClientInfo.oErrors.bAdd(0, gsErrDescr, "", wfEnumErrorTypes.wfErrorTypeError, 0);
						return false;
					}

					if (gsDBUpdate.bIsNotNullOrEmpty())
					{
						if (DataMethods2.glDBUpdate(oClientInfo,
							"tdResourcePlannings",
							gsDBUpdate,
							"PlanningID=" + giNewPlanningID.ToString()) != 1) return false;
					}

					// The new key is passed back to the caller through the update info.
					oUpdate.sNewRecordID = DataTypeFunctions.gsCStr(giNewPlanningID);
				}
				else return false;

				oUpdate.bReload = true;
			}

			return true;
		}

		#endregion
	}
}
