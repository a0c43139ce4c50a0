using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.General
{
	/// <summary>
	/// The searches a user ran on an entity (tsEntitySearchHistory, kept beside the read and changed
	/// records of tsEntityRecordHistory): their descriptions for the search history view.
	/// </summary>
	public class BaseTools
	{
		/// <summary>
		/// "&lt;entity&gt;: &lt;value&gt;, &lt;value&gt;..." from the search's values (SearchParams, an element per
		/// search field; empty ones left out); empty for a search that is not there.
		/// </summary>
		public static string gsGetSearchDesc(ClientInfo oClientInfo, int lSearchID)
		{
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "EntityName,SearchParams", "tsEntitySearchHistory", "SearchID=@SearchID",
				new QueryParams("SearchID", lSearchID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (rs.EOF) return "";
			string sValues = "";
			var oXml = new XmlDocument();
			if (oXml.loadXML(rs["SearchParams"].sValue))
				foreach (XmlNode oNode in oXml.documentElement.childNodes())
					if (oNode.text.bIsNotNullOrEmpty()) sValues += (sValues == "" ? "" : ", ") + oNode.text;
			return rs["EntityName"].sValue + ": " + sValues;
		}
	}
}
