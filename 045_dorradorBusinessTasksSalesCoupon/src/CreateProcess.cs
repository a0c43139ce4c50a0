using dorrador.BusinessTasks.Sales.Coupons;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.Sales.Coupons
{
	#region  Prozessklasse

	/// <summary>
	/// Erzeugt neue Gutschein-Nummern für einen Nummernkreis.
	/// </summary>
	public class CreateProcess : IServerProcess
	{
		#region  IServerProcess - Methoden

		/// <summary>
		/// Liefert Anzahl Objekte in einer Liste.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="sParams">Einzelparameter, getrennt mit ;</param>
		/// <param name="sItemList">Rückgabe der Liste als ;-Listte</param>
		/// <returns>True - Alles ok, False - Fehler</returns>
		public Boolean bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			string[] vParams;
			int iItemCount = 0, lCouponID = 0 ;
			FastString sList = new FastString();
			int i;


			vParams = StringFunctions.Split(sParams, ";");
			// Both the coupon and the count are read only when at least two parameters are given;
			// otherwise both stay 0 and the call fails below.
			if (BasicFunctions.UBound(vParams) > 0)
			{
				lCouponID = DataTypeFunctions.glCInt(vParams[0]);
				iItemCount = DataTypeFunctions.glCInt(vParams[1]);
			}
			
			if( lCouponID == 0 )
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Gutschein an."));
				return false;
			}

			if (iItemCount < 1)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Anzahl an."));
				return false;
			}

			// The item list is just 1..count, e.g. "1;2;3" for 3. Each item causes one
			// bProcessItem call, which creates one new number.
			for (i = 1; i <=iItemCount; i++ )
			{
				if (i > 1) sList.bAppend(";");
				sList.bAppend(i);
			}

			sItemList = sList.sString;

			return true;
		}

		/// <summary>
		/// Öffnen des Prozesses.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="sParams">ServerProcessInfo-Parameter (hier nicht verwendet)</param>
		/// <returns>True - das Aufrufen des Prozesses läuft ohne Fehler. False - es sind Fehler aufgetreten</returns>
		public Boolean bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			//no error
			return true;
		}

		/// <summary>
		/// Batch eröffnen, Zähler auf 0 setzen.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="sParams">ServerProcessInfo-Parameter (hier nicht verwendet)</param>
		/// <param name="oParams">Parameter-Liste (hier nicht verwendet)</param>
		/// <returns>True - der Batch konnte eröffnet werden. False - es sind Fehler aufgetreten</returns>
		public Boolean bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			//no error
			return true;
		}

		/// <summary>
		/// Aufrufen eines Jobs.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="sParams">ServerProcessInfo-Parameter</param>
		/// <param name="oParams">Parameter-Liste</param>
		/// <param name="sItemID">ItemID der Objektliste</param>
		/// <returns>True - das Aufrufen des Prozesses läuft ohne Fehler. False - es sind Fehler aufgetreten</returns>
		public Boolean bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			int lCouponID = 0, lNewNumberID = 0;
			string[] vParams;
			
			vParams = StringFunctions.Split(sParams, ";");
			// Only the first parameter, the coupon set, is used; sItemID serves just as a counter.
			lCouponID = DataTypeFunctions.glCInt(vParams[0]);
		
			//Nummer erzeugen
			lNewNumberID = CouponMethods.glCreateNewNumber(oClientInfo, lCouponID);

			// A failed item stops here; the reason is already in oClientInfo.oErrors from
			// glCreateNewNumber.
			if (lNewNumberID == 0) return false;

			return true;
		}

		/// <summary>
		/// Zum Ende des Batches.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="sParams">ServerProcessInfo-Parameter</param>
		/// <param name="oParams">Parameter-Liste (hier nicht verwendet)</param>
		/// <returns>True - der Batch konnte zum Ende geführt werden, False - es sind Fehler aufgetreten</returns>
		public Boolean bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			//no error
			return true;
		}

		/// <summary>
		/// Zum Ende des Prozesses.
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Objekt</param>
		/// <param name="sParams">ServerProcessInfo-Parameter</param>
		/// <param name="bCancel">Vorgang wurde abgebrochen</param>
		/// <returns>True - der Prozess konnte zum Ende geführt werden, False - es sind Fehler aufgetreten</returns>
		public Boolean bCloseServerProcess(ClientInfo oClientInfo, string sParams, Boolean bCancel)
		{
			//no error
			return true;
		}

		#endregion
	}

	#endregion
}
