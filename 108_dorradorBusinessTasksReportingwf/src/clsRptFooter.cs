using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Reporting.wfIRptInterface
{
	/// <summary>
	/// Describes a footer to be shown with graphical and very fast dorraDor report engine
	/// </summary>
	public class clsRptFooter
	{
		/// <summary>
		/// Created lazily; all accessors create it on first use, so readers never get null.
		/// </summary>
		private Collection mColItems = null;
		
		/// <summary>
		/// Final text
		/// </summary>
		public string sFinalText = null;
		
		/// <summary>
		/// Adds an item to the collection of footer items
		/// </summary>
		/// <param name="sDescription">Description to show</param>
		/// <param name="nAlign">Alignment of the item</param>
		/// <param name="sName">Internal name of the item</param>
		public void gAddItem(string sDescription, PublicEnums.wfEnumAligns nAlign = PublicEnums.wfEnumAligns.wfAlignRight, string sName = "")
		{
			
			clsRptFooterItem o = new clsRptFooterItem();
			
			o.nAlign = nAlign;
			o.sDesc = sDescription;
			o.sName = sName;
			
			if ((mColItems == null)) {mColItems = new Collection();}
			// Items are added without a key, so duplicate names are allowed and insertion order is
			// kept.
			mColItems.Add(o, "", -1, -1);
			
		}
		
		/// <summary>
		/// Returns the items defined within the collection of footer items
		/// </summary>
		/// <returns>Collection containing objects of type clsRptFooterItem</returns>
		public Collection gcolGetItems()
		{
			// Returns the live collection, not a copy; changes made by callers affect the footer.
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
			
			// Translating replaces sDesc in place, so calling it twice translates text that is
			// already translated.
			if ((mColItems == null)) {mColItems = new Collection();}
			
			//---
			// Handle all elements by the dictionary
			foreach (clsRptFooterItem o in mColItems)
			{
				o.sDesc = Dictionary.gsTranslate(oClientInfo, o.sDesc, sLanguage, sCategory);
			}
			//---
			
			return true;
		}
	}
}
