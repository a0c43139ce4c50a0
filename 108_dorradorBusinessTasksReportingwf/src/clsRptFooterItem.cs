using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Reporting.wfIRptInterface
{
	/// <summary>
	/// One footer entry as stored by clsRptFooter.gAddItem; sDesc is replaced in place by
	/// gbTranslateDescriptions, so it holds the translated text afterwards.
	/// </summary>
	public class clsRptFooterItem
	{
		/// <summary>
		/// Alignment of the item (left, right or centered)
		/// </summary>
		public PublicEnums.wfEnumAligns nAlign;
		
		/// <summary>
		/// Description to show
		/// </summary>
		public string sDesc;
		
		/// <summary>
		/// Internal name of the footer item
		/// </summary>
		public string sName;
	}
}
