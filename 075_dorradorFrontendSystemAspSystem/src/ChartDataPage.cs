using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspSystem
{
	#region ChartDataPage 
	/// <summary>
	/// Basisklasse für Seiten, die Diagrammdaten liefern.
	/// Die abgeleiteten Klasse sollten die Funktion <see cref="bFillChartData" /> überschreiben.
	/// </summary>
	public class ChartDataPage : ProcessPage
	{
		/// <summary>
		/// Die Antwort auf die Anfrage. Das Diagramm wird gefüllt und gespeichert.
		/// </summary>
		/// <param name="oClientInfo">Die Benutzerinfo</param>
		/// <param name="sClientID">Die ID der Sitzung</param>
		/// <param name="lContentType">Wie sind die Daten zu interpretiern.</param>
		/// <returns>Die zu interpretierenden Daten gemäß des ContentType.</returns>
		public override string sResponseText(ClientInfo oClientInfo, string sClientID, ref wfEnumContentTypes lContentType)
		{
			dorrador.FrontendSystem.AspChart.AspChart oChart = new dorrador.FrontendSystem.AspChart.AspChart();
			int lChartID;

			string sThisClassFullName = this.Page.GetType().BaseType.FullName;

			lChartID  = DataTypeFunctions.glCInt(Request.QueryString["ChartID"]);
			if (lChartID != 0)
				oChart.gbInitValues(oClientInfo, lChartID);

			// UserData auslesen
			oChart.sUserData = Request.QueryString["UserData"];

			bFillChartData(oClientInfo, oChart);			
			
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ChartDataPage", sThisClassFullName, "", oChart);

			lChartID = oChart.glSaveValues(oClientInfo);
			return "OK;"+lChartID.ToString();
		}

		/// <summary>
		/// Die Funktion soll das Diagramm mit Daten füllen.
		/// </summary>
		/// <param name="oClientInfo">Die Benutzerinfo</param>
		/// <param name="oChart">Das Diagramm, welches ausgefüllt werden soll.</param>
		/// <returns>Dem Ergebnis der Aktion</returns>
		public virtual bool bFillChartData(ClientInfo oClientInfo, dorrador.FrontendSystem.AspChart.AspChart oChart)
		{
			//--- Nichts zurückgeben ---
			return true;
		}
	}
	#endregion
}
