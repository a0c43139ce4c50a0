/*
 * Lists the component versions of one product variant. sParams has the form "product;variant", and
 * both ids are parsed from it. tdComponents is joined to tdDimensionValues to get each version's
 * display text, and rows are ordered newest VersionID first. Each row yields a translated
 * description, "Version", the value text and a translated status word, with VersionID as its
 * value. Exceptions outside parameter parsing are logged and rethrown.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;

using dorrador.FrontendSystem.AspTools;


namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class ComponentVersions : IAspUserCombo
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            int lV = 0;
            int lProduct = 0;

            try
            {
                sDescriptions = "";
                sValues = "";

                #region Parameter holen

                // Parse failures are swallowed and leave the ids at 0. For "12" there is no second
                // part, so sP[1] throws after lProduct is already 12, giving product 12 and
                // variant 0. A null sParams leaves both ids at 0.
                try
                {
                    string[] sP = sParams.Split(';');
                    lProduct = sP[0].glCInt();
                    lV = sP[1].glCInt();
                }
                catch (Exception)
                {                    
                }

                #endregion

                // Both ids are ints, so only numbers are concatenated into the where clause.
                Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "tdDimensionValues.ValueDesc,tdComponents.Status,tdComponents.VersionID", "tdComponents inner join tdDimensionValues on tdComponents.VersionID = tdDimensionValues.ValueID",
                    "ProductID=" + lProduct + " AND VariantID=" + lV, "", "tdComponents.VersionID DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);

                String sSW;

                while (!oRs.EOF)
                {
                    // A separator is added between entries only, so the lists have no leading ";".
                    if (sDescriptions.bIsNotNullOrEmpty())
                    {
                        sDescriptions += ";";
                        sValues += ";";
                    }

                    // The Status code is mapped to a fixed German label; codes outside 0 to 4 fall
                    // to "unbekannt". The label is then passed through Dictionary.gsTranslate.
                    switch (oRs["Status"].lValue)
                    {
                        case 0:
                            sSW = "Entwicklung";
                            break;
                        case 1:
                            sSW = "Freigegeben";
                            break;
                        case 2:
                            sSW = "Ausgelaufen";
                            break;
                        case 3:
                            sSW = "Gesperrt";
                            break;
                        case 4:
                            sSW = "Beistellliste";
                            break;
                        default:
                            sSW = "unbekannt";
                            break;
                    }
                    sSW = Dictionary.gsTranslate(oClientInfo, sSW);
                    // For example, ValueDesc "2.1" with Status 1 gives "Version 2.1 Freigegeben"
                    // after translation, and the matching value is the row's VersionID, such as
                    // 17.
                    sDescriptions += Dictionary.gsTranslate(oClientInfo, "Version") + " " + oRs["ValueDesc"].sValue + " " + sSW;
                    sValues += oRs["VersionID"].lValue;

                    oRs.MoveNext();
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }
        }
    }
}
