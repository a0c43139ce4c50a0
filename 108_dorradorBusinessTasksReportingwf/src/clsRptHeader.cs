using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Reporting.wfIRptInterface
{
	/// <summary>
	/// Ordered list of report columns. All the add overloads end in the five-argument goAddItem.
	/// </summary>
	public class clsRptHeader
	{
		
		/// <summary>
		/// Collection of clsRptHeaderItems
		/// </summary>
		private Collection mColItems = null;
		
		/// <summary>
		/// Should the header fields be replaced by the field IDs (and tsClientFields)?
		/// </summary>
		public bool bUseFieldIDs;

		/// <summary>
		/// The column size (such as "*") whose columns share the width that is left
		/// </summary>
		public string sDynSize = "";
		public bool gbSetDynSizable(string sSize) { sDynSize = sSize; return true; }
		
		/// <summary>
		/// Adds a graphical and very fast dorraDor report engine header item to the collection
		/// </summary>
		/// <param name="oItem">Already prepared header item</param>
		public void gAddItem(clsRptHeaderItem oItem)
		{
			if ((mColItems == null)) {mColItems = new Collection();}
			mColItems.Add(oItem, "", -1, -1);
		}
		
		/// <summary>
		/// Adds a graphical and very fast dorraDor report engine header item to the collection
		/// </summary>
		/// <param name="sSize">Size of the column - either % or px - or just the width</param>
		/// <param name="sDescription">Description of the column</param>
		/// <param name="nAlign">Alignment - left, right or centered</param>
		/// <param name="sName">Name of the column (internal)</param>
		/// <param name="nStyles">Styles to be used for the column. Sum of PublicEnums.wfEnumStyles</param>
		public void gAddItem(string sSize, string sDescription, PublicEnums.wfEnumAligns nAlign = PublicEnums.wfEnumAligns.wfAlignRight, string sName = "", int nStyles = 0)
		{
			// Same as goAddItem but discards the created item.
			goAddItem(sSize, sDescription, nAlign, sName, nStyles);
		}
		// The same with the styles as one PublicEnums.wfEnumStyles value, as reports pass them.
		public void gAddItem(string sSize, string sDescription, PublicEnums.wfEnumAligns nAlign, string sName, PublicEnums.wfEnumStyles nStyles) { goAddItem(sSize, sDescription, nAlign, sName, (int)nStyles); }

		/// <summary>
		/// Column flags under the names the reports pass as nStyles: a date with its time is wfStyleDateTime
		/// </summary>
		public static class wfEnumRptHeaderItemFlags { public const int wfConRptHeaderItemDateTimeUTC = (int)PublicEnums.wfEnumStyles.wfStyleDateTime; }
		
		/// <summary>
		/// Adds a graphical and very fast dorraDor report engine header item to the collection
		/// </summary>
		/// <param name="sSize">Size of the column - either % or px - or just the width</param>
		/// <param name="sDescription">Description of the column</param>
		/// <param name="nAlign">Alignment - left, right or centered</param>
		/// <param name="sName">Name of the column (internal)</param>
		/// <param name="nStyles">Styles to be used for the column. Sum of PublicEnums.wfEnumStyles</param>
		/// <returns>Instance of the header column</returns>
		public clsRptHeaderItem goAddItem(string sSize, string sDescription, PublicEnums.wfEnumAligns nAlign = PublicEnums.wfEnumAligns.wfAlignRight, string sName = "", int nStyles = 0)
		{
			
			clsRptHeaderItem o = new clsRptHeaderItem();
			
			o.sSize = sSize;
			o.nAlign = nAlign;
			o.sDesc = sDescription;
			o.sName = sName;
			o.nStyles = nStyles;
			
			if ((mColItems == null)) {mColItems = new Collection();}
			mColItems.Add(o, "", -1, -1);
			return o;
			
		}
		
		/// <summary>
		/// Adds a graphical and very fast dorraDor report engine header item to the collection
		/// </summary>
		/// <param name="sSize">Size of the column - either % or px - or just the width</param>
		/// <param name="sDescription">Description of the column</param>
		/// <param name="nAlign">Alignment - left, right or centered</param>
		/// <param name="sName">Name of the column (internal)</param>
		/// <param name="nStyles">Styles to be used for the column. Sum of PublicEnums.wfEnumStyles</param>
		/// <param name="nVAlign">Vertical alignment of the column</param>
		/// <param name="sStyles">Custom style of the styles of the header column will be in the div =&gt; class="style", style="style", align="align"</param>
		/// <returns>Instance of the header column</returns>
		public clsRptHeaderItem goAddItem(string sSize, string sDescription, PublicEnums.wfEnumAligns nAlign, string sName, int nStyles, PublicEnums.wfEnumVAligns nVAlign, string sStyles)
		{
			return goAddItem(sSize, sDescription, nAlign, sName, nStyles, nVAlign, sStyles, "");
		}
		
		/// <summary>
		/// Adds a graphical and very fast dorraDor report engine header item to the collection
		/// </summary>
		/// <param name="sSize">Size of the column - either % or px - or just the width</param>
		/// <param name="sDescription">Description of the column</param>
		/// <param name="nAlign">Alignment - left, right or centered</param>
		/// <param name="sName">Name of the column (internal)</param>
		/// <param name="nStyles">Styles to be used for the column. Sum of PublicEnums.wfEnumStyles</param>
		/// <param name="nVAlign">Vertical alignment of the column</param>
		/// <param name="sStyles">Custom style of the header cell div =&gt; class="style", style="style", align="align"</param>
		/// <param name="sHeaderStyles">Custom style of the column cell div =&gt; class="style", style="style", align="align"</param>
		/// <returns>Instance of the header column</returns>
		public clsRptHeaderItem goAddItem(string sSize, string sDescription, PublicEnums.wfEnumAligns nAlign, string sName, int nStyles, PublicEnums.wfEnumVAligns nVAlign, string sStyles, string sHeaderStyles)
		{
			// The base item is added to the collection first, and the extra style properties are
			// set on that stored instance afterwards.
			clsRptHeaderItem o = goAddItem(sSize, sDescription, nAlign, sName, nStyles);
			o.sStyles = sStyles;
			o.sHeaderStyles = sHeaderStyles;
			o.nVAlign = nVAlign;
			return o;
		}
		
		/// <summary>
		/// Returns the collection of header items
		/// </summary>
		/// <returns>Collection containing clsRptHeaderItems</returns>
		public Collection gcolGetItems()
		{
			if ((mColItems == null)) {mColItems = new Collection();}
			return mColItems;
		}
		
		/// <summary>
		/// Translates all needed items - must be called from the graphical reporter itself
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sLanguage">Language to be used</param>
		/// <param name="sCategory">Category to be used</param>
		/// <returns>True if succesful</returns>
		public bool gbTranslateDescriptions(ClientInfo oClientInfo, string sLanguage = "", string sCategory = "*")
		{
			
			// Translation overwrites sDesc in place; after it, lookups by description see the
			// translated text.
			if ((mColItems == null)) {mColItems = new Collection();}
			
			//---
			// Handle all elements by the dictionary
			foreach (clsRptHeaderItem o in mColItems)
			{
				o.sDesc = Dictionary.gsTranslate(oClientInfo, o.sDesc, sLanguage, sCategory);
			}
			//---
			
			return true;
		}
		
		/// <summary>
		/// Returns a specific item from the collection of items
		/// </summary>
		/// <param name="sName">Name of the column</param>
		/// <returns>clsRptHeaderItem - if not found, it is null</returns>
		public clsRptHeaderItem goGetItem(string sName)
		{
			// Unlike the other accessors, a header with no items returns null here without
			// creating the collection.
			if ((mColItems == null)) {return null;}
			foreach (clsRptHeaderItem o in mColItems)
			{
				// The name match ignores case and returns the first match when names repeat.
				if ((StringFunctions.LCase(o.sName) == StringFunctions.LCase(sName))) {return o;}
			}
			return null;
		}
	}
}
