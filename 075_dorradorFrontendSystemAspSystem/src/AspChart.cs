using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Newtonsoft.Json;

namespace dorrador.FrontendSystem.AspChart
{
    public enum wfChartType
    {
        wfChartTypeBar = 1,
        wfChartTypeLine = 2,
        wfChartTypePie = 3
    }

    public class AspChartStyle
    {
        public wfChartType lChartType = wfChartType.wfChartTypeBar;
        public bool bShowLegend;
        public string sTranslatedCaption;
    }

    /// <summary>A data series of the chart.</summary>
    public class AspChartCol
    {
        public string sDesc;
    }

    /// <summary>A category of the chart with one value per series (column).</summary>
    public class AspChartRow
    {
        public string sDesc;
        public List<decimal> acValues = new List<decimal>();

        public decimal get_cValue(int lCol)
        {
            return lCol < acValues.Count ? acValues[lCol] : 0;
        }

        public void set_cValue(int lCol, decimal cValue)
        {
            while (acValues.Count <= lCol) acValues.Add(0);
            acValues[lCol] = cValue;
        }
    }

    public class AspChartCols : List<AspChartCol>
    {
        public bool bAdd(AspChartCol oCol) { Add(oCol); return true; }
    }

    public class AspChartRows : List<AspChartRow>
    {
        public bool bAdd(AspChartRow oRow) { Add(oRow); return true; }
    }

    /// <summary>
    /// A chart's values between the page that fills them (ChartDataPage) and the one that shows
    /// them: saved under a chart ID in tsAspChartValues, read back by that ID.
    /// </summary>
    public class AspChart
    {
        public string sUserData;
        public AspChartStyle oStyle = new AspChartStyle();
        public AspChartCols oCols = new AspChartCols();
        public AspChartRows oRows = new AspChartRows();

        [JsonIgnore]
        public int lChartID;

        public bool gbInitValues(ClientInfo oClientInfo, int lChartID)
        {
            var oParams = new QueryParams();
            oParams.AddParam("ChartID", lChartID);
            string sValues = DataMethods.gsGetDBValuePQ(oClientInfo, "ChartValues", "tsAspChartValues", "ChartID=@ChartID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sValues.bIsNullOrEmpty()) return false;
            oCols.Clear();
            oRows.Clear();
            JsonConvert.PopulateObject(sValues, this);
            this.lChartID = lChartID;
            return true;
        }

        /// <summary>
        /// Saves the values under the chart's ID (read by gbInitValues), a new one for a chart not
        /// read before, and returns it.
        /// </summary>
        public int glSaveValues(ClientInfo oClientInfo)
        {
            var oParams = new QueryParams();
            oParams.AddParam("ChartValues", JsonConvert.SerializeObject(this));
            string sSQL = "UPDATE tsAspChartValues SET ChartValues=@ChartValues WHERE ChartID=@ChartID";
            if (lChartID == 0)
            {
                lChartID = RecordID.glGetNextRecordID(oClientInfo, "tsAspChartValues", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sSQL = "INSERT INTO tsAspChartValues(ChartID,ChartValues) VALUES(@ChartID,@ChartValues)";
            }
            oParams.AddParam("ChartID", lChartID);
            DataMethods2.glDBExecutePQ(oClientInfo, sSQL, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lChartID;
        }
    }
}
