/*
 * Named codes for cookie consent state, record entity kinds and portal search categories.
 */
namespace dorrador.FrontendApp.WebPortal.Base
{
    public enum wfCookiePolicy
    {
        /// <summary>
        /// Being first, Unset equals 0, the default of any unassigned field.
        /// </summary>
        Unset,
        Declined,
        Allowed
    };
    public enum wfEnumRecordEntityIDs
    {
        wfPage = 5500,
	    wfElement = 5600,
	    wfDocuments = 6000,
	    wfForumGroups = 5400
    }
    public enum wfEnumPortalSearchType
    {
        Product = 1,
        Forum = 2,
        SupportCase = 3,
        Lead = 4
    }
}
