/*
 * When an existing reason's availability checkbox changes, the new value is copied onto every time
 * model entry that references that reason. The original and new form XML are parsed separately to
 * compare the flag.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.Resources
{
	public class TimeModelEntryReasons : IBaseUpdate
	{
		#region IBaseUpdate-Members

		public bool gbBaseUpdate(ClientInfo oClientInfo,
			BaseUpdateInfo oUpdate)
		{
			string gsRecordID = oUpdate.sRecordID;

			if (gsRecordID.bIsNotNullOrEmpty())
			{
				int giReasonID = DataTypeFunctions.glCInt(gsRecordID);

				// Only IDs of 0 or above proceed; otherwise nothing is written and true is still
				// returned.
				if (giReasonID > -1)
				{
					int iNewAvailable = 0;
					int iOrigAvailable = 0;					

					XmlDocument xmlDoc = new XmlDocument();

					// If either XML string fails to load, the method returns false.
					if (!xmlDoc.loadXML(oUpdate.sXmlNewValues)) return false;

					// A missing chkAvailable node leaves the value at 0, so an absent field counts
					// as unchecked.
					XmlNode oSingleNode = xmlDoc.selectSingleNode("//*/chkAvailable");
					if (oSingleNode != null)
					{
						iNewAvailable = DataTypeFunctions.glCInt(oSingleNode.text);
					}

					xmlDoc = new XmlDocument();

					if (!xmlDoc.loadXML(oUpdate.sXmlOrigValues)) return false;

					oSingleNode = xmlDoc.selectSingleNode("//*/chkAvailable");
					if (oSingleNode != null)
					{
						iOrigAvailable = DataTypeFunctions.glCInt(oSingleNode.text);
					}

					if (iNewAvailable != iOrigAvailable)
					{
						// Example: original 1 and new 0 set Available=0 on all entries with this
						// ReasonID; the row count is not checked, so zero matches still succeed.
						DataMethods2.glDBUpdate(oClientInfo, "tdTimeModelEntries", "Available=" + iNewAvailable.ToString(), "ReasonID=" + giReasonID.ToString());
					}
				}
			}

			// An empty record ID also reaches here, so no reason is created by this method.
			return true;
		}

		#endregion
	}
}
