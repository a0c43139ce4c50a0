/*
 * Shows one number computed from the tdRatings rows of the record the page currently displays,
 * preceded by a caption label. RatingOrigin chooses which page parameter supplies the record id,
 * and it also serves as the EntityID filter. CalcMode picks the aggregate, and ForValue can
 * restrict the rows to a single rating value. The result is rounded to Decimals places.
 * bOnInsertNewElement seeds defaults when the element is created.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
	public class RatingAVGNumber : dorrador.FrontendApp.WebPortal.Base.WPElement
	{
        public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
        {
            string FESC;
            string sClass = "";
            string sClassInput = "";
            string AddBR = "0";
            int rounding, RatingOrigin;
            int lRecordID = 0;
            if (!bReadProps()) return false;

            DynamicObject oProps = base.oProps;

            sClassInput = oProps.get_sProp("WPFormatInputExt", "");
            // The extended input format wins, with Class as the fallback.
            if (sClassInput.bIsNullOrEmpty()) 
                sClassInput = oProps.get_sProp("Class", "");
            sClass = oProps.get_sProp("WPFormatDesriptionFormatExt", "");
            if (string.IsNullOrEmpty(sClass)) 
                sClass = oProps.get_sProp("ClassDescription", "");

            // Only the exact value "-1" adds a line break after the element.
            AddBR = base.oProps.get_sProp("AddBR", "");
            rounding = base.oProps.get_lProp("Decimals", 0);
            RatingOrigin = base.oProps.get_lProp("RatingOrigin", 0);

            bool hideWhenZero = base.oProps.get_bProp("HideWhenZero", false);
            int calcmode = base.oProps.get_lProp("CalcMode", 0);
            int forValue = base.oProps.get_lProp("ForValue", 0);

            // Any origin other than the four listed leaves lRecordID at 0, so the query then
            // filters on RecordID=0.
            switch (RatingOrigin)
            {
                case 2000: //Product
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "ProductID");
                    break;

                case 5700:
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "TextID");
                    break;

                case 7600:
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CaseID");
                    break;

                case 7670:
                    lRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "SupportCaseCommentID");
                    break;
            }

            decimal rating = 0;
            string clause = "tdRatings.RecordID=" + lRecordID.ToString() + " AND tdRatings.EntityID=" + RatingOrigin.ToString();
            // The clause is kept without the ForValue filter so mode 4 can count all ratings of
            // the record as its denominator.
            string clauseNoValue = clause;
            if (forValue != 0)
            {
                clause = clause.gsClauseAnd("Rating=" + forValue.ToString());
            }

            // Mode 0 averages the ratings. Mode 1 averages rating minus 3, so ratings 4 and 5 give
            // (1+2)/2 = 1.5. Mode 2 counts rows and mode 3 sums rating minus 3. Any mode other
            // than 0 to 4 leaves rating at 0.
            if (calcmode == 0)
                rating = DataMethods.gcGetDBValue(moPortalInfo.oClientInfo, "AVG(CAST(Rating AS MONEY)) AS VALUE", "tdRatings", clause, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            else if (calcmode == 1)
                rating = DataMethods.gcGetDBValue(moPortalInfo.oClientInfo, "AVG(CAST(Rating AS MONEY)-3) AS VALUE", "tdRatings", clause, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            else if (calcmode == 2)
                rating = DataMethods.glGetDBCount(moPortalInfo.oClientInfo, "tdRatings", clause, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            else if (calcmode == 3)
                rating = DataMethods.gcGetDBValue(moPortalInfo.oClientInfo, "SUM(CAST(Rating AS MONEY)-3) AS VALUE", "tdRatings", clause, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            else if (calcmode == 4)
            {
                // Mode 4 gives the percentage of the record's ratings that match ForValue. For
                // example, 3 matches out of 12 ratings gives 100 * (3 / 12) = 25. Dividing by the
                // decimal keeps the fraction.
                decimal countGeneral = DataMethods.glGetDBCount(moPortalInfo.oClientInfo, "tdRatings", clauseNoValue, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // With no ratings at all the division is skipped and the result stays 0.
                if(countGeneral != 0)
                {
                    rating = 100 * (DataMethods.glGetDBCount(moPortalInfo.oClientInfo, "tdRatings", clause, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) / countGeneral);
                }
            }

            FESC = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "InputDesc", false);

            osHTML.bAppend("<DIV id=\"" + base.sElementName + "\">");
            // With hideWhenZero set and a zero result, only the empty div is emitted, so the
            // element id still exists in the page.
            if (hideWhenZero)
            {
                if (rating == 0)
                {
                    osHTML.bAppend("</DIV>");
                    if (AddBR == "-1")
                        osHTML.bAppend("<BR>");

                    return true;
                }
            }

            osHTML.bAppend("<" + moPortalInfo.sLabelTag + " class=\"" + sClass + "\">" + FESC + " </" + moPortalInfo.sLabelTag + ">");
            // The value is rounded to Decimals places with business rounding, so an average of
            // 4.333 with Decimals 1 shows as 4.3.
            osHTML.bAppend("<" + moPortalInfo.sLabelTag + "  class=\"" + sClassInput + "\">" + DataTypeFunctions.gcRound(rating, rounding, DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness).ToString() + " </" + moPortalInfo.sLabelTag + ">");
            osHTML.bAppend("</DIV>");
            if (AddBR == "-1")
                osHTML.bAppend("<BR>");

            return true;
        }

        public override bool bOnInsertNewElement(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            // A new element starts with one decimal and RatingOrigin 2000, the product origin in
            // the switch, before the base insert logic runs.
            EditTools.gbSetElementTextTrans(oClientInfo, base.lElementID, "Decimals", "1", false);
            EditTools.gbSetElementPropertyValue(oClientInfo, base.lElementID, "RatingOrigin", "2000");
            return base.bOnInsertNewElement(oClientInfo);
        }

    }
}
