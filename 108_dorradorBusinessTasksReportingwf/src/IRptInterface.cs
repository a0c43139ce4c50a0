using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Reporting.wfIRptInterface
{
	/// <summary>
	/// This interface MUST be implemented by all reports that want to use the 
	/// graphical and very fast dorraDor report engine, which supports multi 
	/// ascii and pdf output
	/// </summary>
	public interface IRptInterface
	{
		/// <summary>
		/// Retrieves all required information to show a header for the 
		/// report, depending on the paramater list.
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sParams">Parameter list</param>
		/// <returns>Describes the report</returns>
		string gsGetRptCaption(ClientInfo oClientInfo, string sParams);
		
		/// <summary>
		/// Retrieved information text to show within the numeric report engine
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sParams">Parameter list</param>
		/// <param name="nInfoString">Info string type</param>
		/// <returns>Info text</returns>
		string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString);
		
		/// <summary>
		/// Retrieve the header definition required to show the report
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sParams">Parameter list</param>
		/// <returns>Header object</returns>
		clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams);
		
		/// <summary>
		/// Retrieve a recordset for a specific page of the report
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sParams">Parameter list</param>
		/// <param name="lPage">Page to return information for</param>
		/// <returns>Recordset</returns>
		Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage);
		
		/// <summary>
		/// Returns the page count required by the report
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sParams">Parameter list</param>
		/// <param name="sInfoText">Additional (written) record count information</param>
		/// <returns>Number of pages the report will need</returns>
		int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText);
		
		/// <summary>
		/// Retrieve the footer definition required to show the report
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sParams">Parameter list</param>
		/// <param name="sRepeatParam">If the footer must be generated for a group - define the first parameter to repeat</param>
		/// <returns>Footer object</returns>
		clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam);
		
		/// <summary>
		/// Retrieve the sum footer definition required to show the full report (NOT one page)
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sParams">Parameter list</param>
		/// <param name="vntGroupValue">Group value</param>
		/// <returns>Sum footer object</returns>
		clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue);
		
	}
	
}
