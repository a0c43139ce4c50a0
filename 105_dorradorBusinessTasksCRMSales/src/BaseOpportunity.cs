/*
 * Saves the competitor entries of a sales opportunity from the dialog XML that comes with an
 * update, then can mark the opportunity's order completed. Each txtPrice child under DlgParams
 * stands for one competitor. Its price, order flag and memo become one tdOpportunityCompetitors
 * row keyed by opportunity and competitor, inserted first when missing and then updated. The
 * method returns true on every path it reaches.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.CRM.Sales
{
	public class BaseOpportunity : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
	{
		bool dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate.gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
		{
			string sMemoText;
			// The ID comes from sRecordID and falls back to sNewRecordID when that yields 0, so a
			// record that only has a new ID is still found.
			int lOpportunityID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
			if (lOpportunityID == 0)
			{
				lOpportunityID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
			}
			dorrador.Sys.Xml.XmlDocument xmlDocument = new dorrador.Sys.Xml.XmlDocument();
			xmlDocument.loadXML(oUpdate.sXmlNewValues);
			dorrador.Sys.Xml.XmlNode xmlDlgParams = xmlDocument.selectSingleNode("//*/txtXmlMasterPage3/DlgParams");
			if (xmlDlgParams != null)
			{
				foreach (dorrador.Sys.Xml.XmlNode xmlChild in xmlDlgParams.childNodes())
				{
					if (StringFunctions.Left(xmlChild.nodeName, 8) == "txtPrice")
					{
						// The competitor ID is taken from the node name after its txtPrice prefix,
						// and the same ID selects the matching GetOrder_ and txtMemoText_ nodes.
						int lCompetitorID = DataTypeFunctions.glCInt(StringFunctions.Mid(xmlChild.nodeName, 10));
						string price = xmlChild.text;
						dorrador.Sys.Xml.XmlNode xmlCompetitorField = xmlDlgParams.selectSingleNode("//*/GetOrder_" + lCompetitorID);
						bool bGetOrder = DataTypeFunctions.gbCBool(xmlCompetitorField.text);
						xmlCompetitorField = xmlDlgParams.selectSingleNode("//*/txtMemoText_" + lCompetitorID);
						sMemoText = xmlCompetitorField.text;
						// The price text is converted to currency and back to a string, and the
						// order flag is stored as an integer.
						string sValues = "CompetitorPrice=" + DataTypeFunctions.Str(DataTypeFunctions.gcCCur(price));
						sValues = sValues + ",GetOrder=" + DataTypeFunctions.glCInt(bGetOrder);
						string where = "CompetitorID=" + lCompetitorID + " AND OpportunityID=" + lOpportunityID;
						// A competitor of the competitor list that the opportunity does not list yet
						// gets its row here, which the values below fill.
						QueryParams oParams = new QueryParams("OpportunityID", lOpportunityID);
						oParams.AddParam("CompetitorID", lCompetitorID);
						dorrador.Sys.Data.DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdOpportunityCompetitors (OpportunityID, CompetitorID) SELECT @OpportunityID, c.CompetitorID FROM tdCompetitors c " +
							"WHERE c.CompetitorID=@CompetitorID AND NOT EXISTS (SELECT 1 FROM tdOpportunityCompetitors o WHERE o.OpportunityID=@OpportunityID AND o.CompetitorID=c.CompetitorID)", oParams);
						// The update and the memo write use the same where clause and rely on the
						// row that the insert above guarantees; the memo goes through gbUpdateMemo
						// instead of the value list.
						dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdOpportunityCompetitors", sValues, where);
						dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdOpportunityCompetitors", "MemoText", sMemoText, where);
					}
				}
			}
			// With this option set, an opportunity whose Completed value is nonzero and which has
			// an OrderID marks that sales order with OrderCompleted=-1; a zero in either value
			// skips the update.
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOrderOnOpp", false, 0, 0))
			{
				int lCompleted = DataMethods.glGetDBValue(oClientInfo, "Completed", "tdSalesOpportunities", "OpportunityID=" + lOpportunityID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (lCompleted != 0)
				{
					int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOpportunities", "OpportunityID=" + lOpportunityID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lOrderID != 0)
					{
						dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderCompleted=-1", "OrderID=" + lOrderID);
					}
				}
			}
			return true;
		}
	}
}
