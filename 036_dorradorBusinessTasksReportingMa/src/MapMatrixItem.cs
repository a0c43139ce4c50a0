/*
 * Holds one map entry: an address ID and its coordinates, marker title, icon and counter, and a
 * second coordinate pair.
 */
using System;

namespace dorrador.BusinessTasks.Reporting.MapReports
{
	public class MapMatrixItem
	{
		public int lAddressID=0;
		public decimal cAddressLat=0;
		public decimal cAddressLong=0;
		public String sMarkerTitle="";
		public String sMarkerIcon="";
		public int lMarkCounter=0;
		public decimal cItemLat=0;
		public decimal cItemLong=0;
	}
}
