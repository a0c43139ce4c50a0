/*
 * Draws a rating form and stores the submitted rating in tdRatings. bDraw first checks access. It
 * then loads any existing rating by the current user for the current record into the session
 * cache. Next it draws the child elements inside a post form and adds hidden fields identifying
 * the rated record and this element. On postback, bExecuteCmd reads the rating and memo from the
 * posted form and updates the user's existing row or inserts a new one. It can optionally also
 * stamp the rated record's change date. The rated entity is set by the RatingOrigin property and
 * mapped to a record ID by mlGetRecordID.
 */
using System;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    /// <summary>
    /// kompl. Bewertungsdialog für Portaltexte, usw.
    /// fügt nur eine Bewertung hinzu, bei slbst vorhandenen Bewertungen ist es zu erweitern
    /// </summary>
    public class Ratings : WPElement
    {
        public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
        {
            if (!bReadProps())
                return false;

            int llLogID = moPortalInfo.lLogID;
            // A user without an address may rate only when AllowAnonymous is on and a portal log
            // ID exists. Otherwise a translated login hint is shown and drawing still reports
            // success.
            if (moPortalInfo.oLogInInfo.lAddressID == 0)
            {
                if (!(oProps.get_bProp("AllowAnonymous", false) && llLogID != 0))
                {
                    osHTML.bAppend("<" + moPortalInfo.sLabelTag + ">" + Sys.Main.Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Sie müssen angemeldet sein, um eine Bewertung abgeben zu können.", moPortalInfo.sLanguage) + "</" + moPortalInfo.sLabelTag + ">");
                    return true;
                }
            }

            string lsUrl = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID);
            osHTML.bAppend("<form method=\"post\" action=\"" + lsUrl + "\" ");
            osHTML.bAppend(" id=\"" + sElementName + "\" ");

            // This runs before bDrawChildElements, so the session values are in place when the
            // child elements are drawn.
            mSetValuesToForm();

            osHTML.bAppend(" >" + Sys.Tools.StringFunctions.vbCrLf());

            bDrawChildElements(osHTML);

            string lsFormatClass = oProps.get_sProp("WPFormatButtonExt");

            if (lsFormatClass.bIsNullOrEmpty())
                lsFormatClass = oProps.get_sProp("ClassButton");



            string lsButtonText = Toolfunctions.gsGetElementText(moPortalInfo, mlElementID, "ButtonText");
            osHTML.bAppend("<input type=\"submit\" value=\"" + lsButtonText + "\"");
            osHTML.bAppend(" id=\"" + sElementName + "_Button\"");
            if (lsFormatClass.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + lsFormatClass + "\"");
            // Both this submit name and the hidden txtWebPortalCmd field below carry this
            // element's ID.
            osHTML.bAppend(" name=\"SubmitWebPortalCmd_" + lElementID.ToString() + "\" ");
            osHTML.bAppend(">" + Sys.Tools.StringFunctions.vbCrLf());

            int llRatingOrigin = oProps.get_lProp("RatingOrigin");
            // The record ID is posted so that bExecuteCmd uses it first. It falls back to the
            // portal parameters only when the posted value is missing or 0.
            osHTML.bAppend("<input type=\"hidden\" name=\"RatingRecordID_" + llRatingOrigin.ToString() 
                + "\" value=\"" + mlGetRecordID(llRatingOrigin).ToString() + "\" >" 
                + Sys.Tools.StringFunctions.vbCrLf());
            osHTML.bAppend("<input type=\"hidden\" name=\"txtWebPortalCmd\" value=\"" + mlElementID.ToString() + "\" >" + Sys.Tools.StringFunctions.vbCrLf());
            osHTML.bAppend("</form>" + Sys.Tools.StringFunctions.vbCrLf());

            return true;
        }

        /// <summary>
        /// Looks up the current user's rating and memo for the rated record and stores that
        /// recordset, together with a new empty DynamicObject, in the session cache. When the
        /// record ID is 0, no query runs and a null recordset is stored, replacing any earlier one.
        /// </summary>
        void mSetValuesToForm()
        {
            Recordset loRs = null;
            Sys.Tools.DynamicObject loCurrentDynValues = new Sys.Tools.DynamicObject();

            int llRatingOrigin = oProps.get_lProp("RatingOrigin");
            
            int llRecordID = mlGetRecordID(llRatingOrigin);
            if (llRecordID != 0)
            {
                int llAddressID = moPortalInfo.oLogInInfo.lAddressID;
                string lsClause = "EntityID=" + llRatingOrigin.ToString() + " AND RecordID="+llRecordID.ToString()+" AND AddressID=" + llAddressID.gs2Sql();
                //if the user is not registered, he can set a rating depending on the security token
                if (llAddressID == 0)
                {
                    // Anonymous rows are all stored with AddressID 0, so the WPLogID condition is
                    // what separates one anonymous rater's row from another's.
                    lsClause = lsClause.gsClauseAnd("WPLogID=" + (moPortalInfo.lLogID.ToString()));
                }
                loRs = Sys.Data.DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo, "Rating, MemoText", "tdRatings", lsClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            
            moPortalInfo.oClientInfo.oSessionCache.gbSetValue("WebPortal", "Form", "CurrentDynValues", loCurrentDynValues);
            moPortalInfo.oClientInfo.oSessionCache.gbSetValue("WebPortal", "Form", "CurrentRecord", loRs);
        }

        /// <summary>
        /// Maps the entity number to its portal parameter: 2000 to ProductID, 5700 to TextID, 7600
        /// to CaseID and 7670 to SupportCaseCommentID. Any other number yields 0.
        /// </summary>
        int mlGetRecordID(int lEntityID)
        {
            int llRecordID = 0;
            switch (lEntityID)
            {
                case 2000: //Product
                    llRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "ProductID");
                    break;
                case 5700: //Text
                    llRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "TextID");
                    break;
                case 7600: //Case
                    llRecordID= Toolfunctions.glGetWebPortalParam(moPortalInfo, "CaseID");
                    break;
                case 7670: //SupportCaseComment
                    llRecordID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "SupportCaseCommentID");
                    break;
            }
            return llRecordID;
        }

        public override bool bExecuteCmd()
        {
            if (!bReadProps())
                return false;

            string lsRatingMemo = "";

            string lsRatingMemoLong = "";

            int llRatingValue = 0;

            int llRatingOrigin = oProps.get_lProp("RatingOrigin"); //Which entity is the one that should be rated

            int llRatingRecordId = Sys.Tools.DataTypeFunctions.glCInt(moPortalInfo.oRequest.Form["RatingRecordID_" + llRatingOrigin.ToString()]);
            //If the correct recordid was not submitted, try to determine the record id based on the session information
            if (llRatingRecordId == 0)
                llRatingRecordId = mlGetRecordID(llRatingOrigin);

            int llRatingValuePostback = 0;

            //if there is no addressid and no anonymous login, the command fails
            if (moPortalInfo.oLogInInfo.lAddressID == 0 && !oProps.get_bProp("AllowAnonymous", false))
                return false;



            // Every posted key is checked against all four patterns, and when several keys match,
            // the last one in AllKeys order wins. The generic "_Value" test catches the combo or
            // text input. The record-specific key, for example "Stars_2000_17_Value" for origin
            // 2000 and record 17, matches the star control's hidden field and also satisfies the
            // generic test.
            foreach (string lsKey in moPortalInfo.oRequest.Form.AllKeys)
            {
                if (lsKey.EndsWith("MemoText"))
                {
                    lsRatingMemo = moPortalInfo.oRequest.Form[lsKey];
                }

                if (lsKey.EndsWith("_Value"))
                {
                    llRatingValue = Sys.Tools.DataTypeFunctions.glCInt(moPortalInfo.oRequest.Form[lsKey]);
                }

                if (lsKey.EndsWith("_" + llRatingOrigin.ToString() + "_" + llRatingRecordId.ToString() + "_Value"))
                {
                    llRatingValuePostback = Sys.Tools.DataTypeFunctions.glCInt(moPortalInfo.oRequest.Form[lsKey]);
                }

                if (lsKey.EndsWith("MemoText_" + llRatingRecordId.ToString()))
                {
                    lsRatingMemoLong = moPortalInfo.oRequest.Form[lsKey];
                }
            }

            // The record-specific memo and value override the generic ones. The record-specific
            // value wins only when it is above 0, so an empty star field does not erase a value
            // taken from another input.
            if (!string.IsNullOrEmpty(lsRatingMemoLong))
                lsRatingMemo = lsRatingMemoLong;

            if (llRatingValuePostback > 0)
                llRatingValue = llRatingValuePostback;

            // The memo is cleaned in place before it is written to the database.
            Sys.Tools.StringFunctions.gbRemoveXSS(ref lsRatingMemo);

            if (llRatingValue != 0)
            {
                // A rating whose record cannot be resolved is rejected without an error message.
                if (llRatingRecordId == 0)
                    return false;

                string lsClause;
                int llAddressID = moPortalInfo.oLogInInfo.lAddressID;

                lsClause = "EntityID=" + llRatingOrigin.ToString() + " AND RecordID="+llRatingRecordId.ToString()+" AND AddressID=" + llAddressID.gs2Sql();
                //if the user is not registered, he can set a rating depending on the security token
                if (llAddressID == 0)
                {
                    lsClause = lsClause.gsClauseAnd("WPLogID=" + (moPortalInfo.lLogID.ToString()));
                }

                // Whether a row exists decides between update and insert. This keeps one row per
                // user, or per anonymous log ID, for each rated record.
                bool lbExists = Sys.Data.DataMethods.gbDBExists(moPortalInfo.oClientInfo, "RatingID", "tdRatings", lsClause, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                bool lbSuccess = false;
                string lsSql;
                if (lbExists)
                {
                    // On update the date is always refreshed, but the memo is overwritten only
                    // when a new one was posted. An empty memo therefore keeps the stored text.
                    lsSql = "Rating=" + llRatingValue.ToString() + ",RatingDate=" + System.DateTime.Now.gs2Sql();
                    
                    if (lsRatingMemo.bIsNotNullOrEmpty())
                        lsSql += ", MemoText=" + lsRatingMemo.gs2Sql();
                    if (Sys.Data.DataMethods2.glDBUpdate(moPortalInfo.oClientInfo, "tdRatings", lsSql, lsClause) > 0)
                        lbSuccess = true;
                }
                else
                {
                    // A new row takes the next ID from glGetNextRecordID and records both the
                    // address ID and the portal log ID.
                    lsSql = "INSERT INTO tdRatings (RatingID, EntityID, RecordID, AddressID, Rating, MemoText, RatingDate, WPLogID) VALUES ("
                        + Sys.Data.RecordID.glGetNextRecordID(moPortalInfo.oClientInfo, "tdRatings").ToString()
                        + ", " + llRatingOrigin.ToString() + ", " + llRatingRecordId.ToString() + ", " + llAddressID.ToString()
                        + ", " + llRatingValue.ToString() + ", " + lsRatingMemo.gs2Sql()
                        + ", " + System.DateTime.Now.gs2Sql() + ", " + moPortalInfo.lLogID.ToString() + ")";
                    
                    if (Sys.Data.DataMethods2.glDBExecute(moPortalInfo.oClientInfo, lsSql) > 0)
                        lbSuccess = true;
                }

                if (lbSuccess)
                {
                    // With SetChangeDate on, the entity's table and key field are looked up in
                    // tsEntities, and the rated record's ChangeDate and ChangeUser are updated.
                    // For example, if tsEntities lists key field F for the entity, record 17 gives
                    // the clause "F = 17". The outcome of this update does not affect the return
                    // value.
                    if (oProps.get_bProp("SetChangeDate", false))
                    {
                        string lsTable = Sys.Data.DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "DBTableName", "tsEntities", "EntityID=" + llRatingOrigin.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (lsTable.bIsNotNullOrEmpty())
                        {
                            string lsField = Sys.Data.DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "DBIndexField", "tsEntities", "EntityID=" + llRatingOrigin.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            lsClause = lsField + " = "+llRatingRecordId;

                            string lsSetClause = "ChangeDate = " + System.DateTime.Now.gs2Sql(true) + ", ChangeUser = " + moPortalInfo.oClientInfo.oClientProperties.sCurrentUser.gs2Sql();

                            Sys.Data.DataMethods2.glDBUpdate(moPortalInfo.oClientInfo, lsTable, lsSetClause, lsClause);
                        }

                    }
                }

                return lbSuccess;

            }
            else //Rating Value = 0 => Fehler melden
            {
                moPortalInfo.oClientInfo.oErrors.bAdd("Wert der Bewertung konnte nicht ermittelt werden");
                return false;
            }

        }


        public override bool bOnInsertNewElement(Sys.Data.ClientInfo oClientInfo)
        {
            // New elements default to the Ratings data source and to entity 2000.
            EditTools.gbSetElementPropertyValue(oClientInfo, lElementID, "DataSource", "Ratings");
            EditTools.gbSetElementPropertyValue(oClientInfo, lElementID, "RatingOrigin", "2000");
            return true;
        }
    }
}
