/*
 * Keeps running decimal sums for the aggregation fields of one report section, plus a counter of
 * the records handled. The constructor reads which columns to sum from the field properties. Each
 * gHandleNextRS call adds that record's values and raises the counter, and gResetAggregationInfos
 * sets everything back to zero.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.FrontendSystem.AspReports
{
    public sealed class SectionAggregationInfo
    {
        public ReportSection oSection;

        public DynamicObject oAggregationValues = null;

        //Unique Name when the operation has no 'Field' set - Increment the DynamicObject-Property when no 'FieldName' is set!
        private string msUniqueCounterName = "SmartReportSectionFooterUnquieCounterNameTODO";

        public SectionAggregationInfo(ReportSection oReportSection, ClientInfo oClientInfo)
        {
            this.oSection = oReportSection;
            this.gInitAggregationFields(oClientInfo);
        }

        //LookUp and Init:
        private void gInitAggregationFields(ClientInfo oClientInfo)
        {
            // The object is always created. With no section it stays empty, and gHandleNextRS then
            // does nothing.
            oAggregationValues = new DynamicObject();

            if (oSection != null)
            {
                // The counter shares the property bag with the sums, so the loops below have to
                // tell it apart by name.
                oAggregationValues.set_Prop(msUniqueCounterName, 0);

                //create FastRS for all field-config-properties
                FastRecordset frsSectionProperties = DataMethods.gfrsGetFastRecordset(oClientInfo, "PropertyName, PropertyValue", "tdSmartReportFieldProperties"
                   , "PropertyName like 'AggregationField%' AND FieldID IN (SELECT FieldID FROM tdSmartReportFields WHERE SectionID=" + this.oSection.lSectionID + " )", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!frsSectionProperties.EOF)
                {
                    // Column 1 is PropertyValue, and its text names the record column to sum. Each
                    // one starts at 0m.
                    oAggregationValues.set_Prop(frsSectionProperties[1].sValue, 0m);

                    //Move Next
                    frsSectionProperties.MoveNext();
                }
            }
        }

        public void gHandleNextRS(Recordset rs)
        {
            if (this.oAggregationValues != null && oSection != null)
            {
                // For example, a sum of 10 plus a record value of 2.5 becomes 12.5.
                foreach (DynamicObjectProperty oProp in this.oAggregationValues)
                {
                    // Skips the counter and nameless entries, because they are not record columns.
                    if (oProp.sName == msUniqueCounterName || string.IsNullOrEmpty(oProp.sName))
                    {
                        continue;
                    }
                    else
                    {
                        oProp.vntValue = this.oAggregationValues[oProp.sName] + SmartReportTools.DataTools.gcGetRSValue(rs, oProp.sName, oSection);
                    }
                }

                //Ist effizienter - zukünftiger MoveLast&MoveFirst nicht nötig
                this.oAggregationValues.set_Prop(msUniqueCounterName, this.oAggregationValues.get_lProp(msUniqueCounterName) + 1);
            }
        }

        public void gResetAggregationInfos()
        {
            if (this.oAggregationValues != null)
            {
                // This also sets the record counter to 0m, so counting starts again from zero.
                foreach (DynamicObjectProperty oProp in this.oAggregationValues)
                {
                    oProp.vntValue = 0m;
                }
            }
        }
    }
}
