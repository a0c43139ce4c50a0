/*
 * Handles the sales order save event. After a successful save, every device tied to the order gets
 * the order's customer if it has none yet. Devices come from the order's own DeviceID, from serial
 * numbers on position variants, from combination variants at any nesting depth, and from device ID
 * lists typed into positions, with duplicates dropped. Each device is then updated, and the same
 * customer is pushed down recursively to devices recorded as its parts, up to a fixed depth.
 */
using System.Collections.Generic;
using System;
using System.Data.SqlClient;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

using dorrador.BusinessTasks.Sales.Orders;

namespace dorrador.BusinessTasks.CRM.Devices
{
	public  class SalesOrderSave : ISysEvents2
	{
		#region  ISysEvents2 Members
		
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			// The event parameter string is read as the success flag; only a successful save
			// triggers the device update.
			bool bSaveAsSuccess = DataTypeFunctions.gbCBool(sParams);
			SalesOrder oOrder = (SalesOrder) oParam;
			
			try
			{
				if (bSaveAsSuccess)
				{
					mSetDeviceCustomer(oClientInfo, oOrder);
				}
			}
			catch (Exception ex)
			{
				// Failures are logged and reported through bError and sMsg instead of propagating.
				// The message is appended to any text already in sMsg.
				oClientInfo.LogSysEvent("SalesOrderSave:" + ex.Message);
				bError = true;
				sMsg = sMsg + " " + ex.Message;
			}
		}

		/// <summary>
		/// Does no work before the save; both branches are empty.
		/// </summary>
		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			bool bSaveAsSuccess = DataTypeFunctions.gbCBool(sParams);
			SalesOrder oOrder = (SalesOrder) oParam;
			
			try
			{
				if (bSaveAsSuccess == true)
				{
				}
				else
				{
				}
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("SalesOrderSave:" + ex.Message);
				bCancel = true;
				sMsg = sMsg + " " + ex.Message;
			}
		}
		
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}
		#endregion
		private void mSetDeviceCustomer(ClientInfo oClientInfo, SalesOrder oOrder)
		{
			//Devices-From-Order
			List<int> lstDevices = new List<int>();
			// The order header's DeviceID is added first even when it is 0; the per-device update
			// returns at once for 0.
			lstDevices.Add(oOrder.oMember.get_lProp("DeviceID", 0));

			foreach (SalesOrderPos oPos in oOrder.Positions) 
			{
				// Positions flagged as deleted contribute no devices.
				if (oPos.oMember.get_bProp("PosDeleted", false))
					continue;

				int productID = oPos.oMember.get_lProp("ProductID", 0);
				//Varianten
				foreach (SalesOrderPosVar oVar in oPos.Variants) 
				{
			        foreach (object sn in oVar.SerialNumbers) 
					{
						int lSN = DataTypeFunctions.glCInt(sn);

						// Each serial number value is used as an IdentGroup. Every tdSerialNumbers
						// row for that product and group supplies a dimension for the device
						// lookup. Only device IDs above 0 that are not yet listed are added.
						Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo,
							"DimensionID,SerialNumber", "tdSerialNumbers",
							"ProductID=" + productID + " AND IdentGroup=" + lSN);

			            while (!rs.EOF) 
						{
							var devId = DeviceTools.glGetDeviceIDByIdentGroup(oClientInfo, productID, rs["DimensionID"].lValue, lSN);
							if (devId > 0 && ! lstDevices.Contains(devId))
								lstDevices.Add(devId);

							rs.MoveNext();
			            }						
					}
				}

				//Kombivarianten
				foreach (SalesOrderPosComb oComb in oPos.Combinations) 
				{
					mGetCombinationDevices(oClientInfo, oComb, lstDevices);
				}

				//Selbst zugewiesene Geräte
				if (oPos.oMember.get_sProp("Devices", "").bIsNotNullOrEmpty()) 
				{
					// Manual assignments are a semicolon-separated ID list. Entries that parse to
					// 0 are skipped, and IDs already listed are ignored.
					foreach (string sDevID in oPos.oMember.get_sProp("Devices", "").Split(';')) 
					{
						int devId = DataTypeFunctions.glCInt(sDevID);
						if (devId == 0)
							continue;

						if (!lstDevices.Contains(devId))
							lstDevices.Add(devId);
					}
				}
			}

			foreach (int lDevId in lstDevices) 
			{
				// Every collected device gets the order's customer, with the part recursion
				// starting at level 0.
				mSetDeviceCustomer(oClientInfo, lDevId, oOrder.oMember.get_lProp("CustomerID", 0), 0);
			}
		}

		/// <summary>
		/// Runs the same serial number lookup as plain variants, using the combination's product.
		/// It then recurses into nested combinations, adding to the same shared list.
		/// </summary>
		private void mGetCombinationDevices(ClientInfo oClientInfo, SalesOrderPosComb oComb, List<int> lstDevices) 
		{
			int productID = oComb.oMember.get_lProp("ProductID", 0);
			//Kombivarianten
			foreach (SalesOrderPosCombVar oVar in oComb.Variants) 
			{
				//Varianten
		        foreach (object sn in oVar.SerialNumbers) 
				{
					int lSN = DataTypeFunctions.glCInt(sn);

					Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo,
						"DimensionID,SerialNumber", "tdSerialNumbers",
						"ProductID=" + productID + " AND IdentGroup=" + lSN);

		            while (!rs.EOF) 
					{
						var devId = DeviceTools.glGetDeviceIDByIdentGroup(oClientInfo, productID, rs["DimensionID"].lValue, lSN);
						if (devId > 0 && ! lstDevices.Contains(devId))
							lstDevices.Add(devId);

						rs.MoveNext();
		            }					
				}
			}

			//verschachtelte Kombivarianten
			foreach (SalesOrderPosComb oSubcomb in oComb.Combinations) 
			{
				mGetCombinationDevices(oClientInfo, oSubcomb, lstDevices);
			}
		}

		/// <summary>
		/// The update only touches a device whose CustomerID is null or 0, so a device that already
		/// has a customer keeps it. The level guard bounds the part recursion: the first call runs
		/// at level 0 and each child gets the incremented value. Calls at levels 0 through 10 do
		/// their work and a call at level 11 returns, so 11 levels in all.
		/// </summary>
		private void mSetDeviceCustomer(ClientInfo oClientInfo, int lDeviceID, int lOrderCustomerID, int lLevel)
		{
			//Endless-Loop-Sperre
			if (lLevel > 10) 
				return; //Exit sub

			lLevel++;

			if (lDeviceID == 0)
				return;
			//Add
			DataMethods2.glDBUpdate(oClientInfo, "tdDevices", "CustomerID=" + lOrderCustomerID, "isNull(CustomerID,0)=0 AND DeviceID=" + lDeviceID);

			//Teileverwendungen der Zwischenebene auch auf den Endkunden setzen
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo,
			                                             "d.DeviceID as AssignedDeviceID", 
			                                             "tdDevicePartAssignments dpa " + 
			                                             " INNER JOIN tdSerialNumbers sn ON dpa.ProductID = sn.ProductID AND dpa.IdentGroup = sn.IdentGroup " + 
			                                             " LEFT JOIN tdDevices d on sn.SerialNumber = d.DeviceNumber and sn.ProductID = d.ProductID", 
			                                             "dpa.DeviceID = " + lDeviceID);			
			
			// Each part assigned to this device is matched through its serial number to a device
			// of the same product. That device receives the same customer one level deeper.
			while (!rs.EOF) 
			{
				mSetDeviceCustomer(oClientInfo, rs["AssignedDeviceID"].lValue, lOrderCustomerID, lLevel);
				//Next Entry
				rs.MoveNext();
			}		
		}
	}
}
