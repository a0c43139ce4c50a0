/*
 * Carries paging, sort and filter options; by default it requests headers only, with no row limit.
 */
namespace dorrador.BusinessTasks.Base.RestApi
{
	public class QueryParams
	{
		public bool bHeaderOnly { get; set; } = true;
		public int lSkip { get; set; } = 0;
		public int lTop { get; set; } = -1;
		public string sOrderBy { get; set; } = "";
		public string sFilter { get; set; } = "";
	}

}
