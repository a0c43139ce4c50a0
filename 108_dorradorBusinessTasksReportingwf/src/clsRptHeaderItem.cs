using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Reporting.wfIRptInterface
{
	/// <summary>
	/// Describes a cell in the header of — for example — the graphical and very fast dorraDor report engine
	/// </summary>
	public class clsRptHeaderItem
	{
		/// <summary>
		/// Size of the column - either % or px - or just the width
		/// </summary>
		public string sSize;
		
		/// <summary>
		/// Alignment of column content - left, right or centered
		/// </summary>
		public PublicEnums.wfEnumAligns nAlign;
		
		/// <summary>
		/// Description of the column
		/// </summary>
		public string sDesc;
		
		/// <summary>
		/// Name of the column (internal)
		/// </summary>
		public string sName;
		
		/// <summary>
		/// Styles to be used for the column. Sum of wfEnumStyles
		/// </summary>
		public int nStyles;
		
		/// <summary>
		/// carrier value
		/// </summary>
		public decimal cCarrier;
		
		/// <summary>
		/// running value (cumulative)
		/// </summary>
		public decimal cRunning;
		
		/// <summary>
		/// Vertical alignment of the column
		/// </summary>
		public PublicEnums.wfEnumVAligns nVAlign;
		
		/// <summary>
		/// Custom style of the content cell div =&gt; class="style", style="style", align="align"
		/// </summary>
		public string sStyles;
		
		/// <summary>
		/// Custom style of the header cell div =&gt; class="style", style="style", align="align"
		/// </summary>
		public string sHeaderStyles;

		/// <summary>
		/// Custom code styles to be used for the column
		/// </summary>
		public int nCodeStyles;

		/// <summary>
		/// Number format string for support of a custom number format
		/// </summary>
		public string sNumberFormat;
	}
}
