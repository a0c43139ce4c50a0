/*
 * Writes discounts for pairs of customer and product price groups into tdDiscountMatrix from an
 * XML document with ten numbered form rows. One side of each pair is fixed by the caller and the
 * other is taken from the row. For each row with a group name it raises a before-event that can
 * abort the whole save, then deletes, updates or inserts the base row with Quantity 0 and rebuilds
 * the quantity scale rows. All changes run in one transaction, rolled back on abort and committed
 * at the end, and the shorter overload writes to main matrix 1.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.FrontendApp.AspSalesTools
{

    // Tabelle : DiscountMatrix

    // Bsp:
    //                   Kd1   Kd2   Kd4
    //   Produkt 1/Pgr1  10    20    60
    //   Produkt 2/Pgr2  15    30    70
    //   Produkt 3/Pgr3  20    40    20       
    //   


    /// <summary>
    /// Prozess zum hinzufügen der Rabatte in die DiscountMatrix 
    /// </summary>
    public class DiscountMatrix
    {
        // Matrix eintragen

        /// <summary>
        /// Updatet eine bestehende Matrix 
        /// </summary>
        /// <param name="oClientInfo">Datenverbindung und Benutzerinformationen</param>
        /// <param name="sPriceGroupFix">Preisgruppe</param>
        /// <param name="bPriceGroupCustomer">Preisgrupe vom Kunden oder könnte auch die Preisgruppe vom Produkt sein</param>
        /// <param name="sXmlValues">Xml-String mit den Formularfedlern</param>
        /// <returns>Bool ob die Aktion funktioniert hat</returns>
        public static bool gbUpdateDiscountMatrix(ClientInfo oClientInfo, string sPriceGroupFix, bool bPriceGroupCustomer, string sXmlValues)
        {
            // Defaultmatrixdie 1, alle andere Matrix über SaveMatrixAction auf Matrixseite zu greifen
            return gbUpdateDiscountMatrix(oClientInfo, sPriceGroupFix, bPriceGroupCustomer, sXmlValues, 1);
        }

        /// <summary>
        /// Every delete, update and insert below filters on or stores lMainMatrixID, so only rows
        /// of the given matrix are changed.
        /// </summary>
        public static bool gbUpdateDiscountMatrix(ClientInfo oClientInfo, string sPriceGroupFix, bool bPriceGroupCustomer, string sXmlValues, int lMainMatrixID)
        {
            int lLoop, lCount;
            string sPriceGroup, sPriceGroupProduct, sPriceGroupCustomer;
            string sDiscount, sDiscountScale;
            string[] sDiscountScaleDummy, sDummyArr;
            decimal fVariant, fDiscount;

            // Without a fixed price group there is no pair to write, so false is returned before
            // parsing.
            if (sPriceGroupFix.bIsNullOrEmpty()) return false;

            XmlDocument oValues = new XmlDocument();
            if (!oValues.loadXML(sXmlValues))
            {
                oClientInfo.LogSysEvent("DiscountMatrixDiscountsT: error parsing Values: " + oValues.parseError.reason);
                return false;
            }

            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

            XmlNode oRoot = oValues.documentElement;
            // The form always has ten rows, _R0 to _R9; unlike the discount-list form this count
            // is not configurable.
            for (lCount = 0; lCount <= 9; lCount++)
            {
                // Preisgruppennummer uebernehmen
                sPriceGroup = "";
                try { sPriceGroup = oRoot.selectSingleNode("txtPriceGroupName_R" + lCount.ToString()).text; } catch { }

                // Zeile nur bearbeiten wenn es auch eine Preisgruppennummer gibt
                if (sPriceGroup.bIsNotNullOrEmpty())
                {
                    sDiscount = "";
                    fDiscount = 0;
                    try { sDiscount = oRoot.selectSingleNode("txtDiscount_R" + lCount.ToString()).text; } catch { }

                    sDiscountScale = "";
                    try { sDiscountScale = oRoot.selectSingleNode("txtDiscountScale_R" + lCount.ToString()).text; } catch { }

                    // An empty or non-numeric discount leaves fDiscount at 0, so a row with only a
                    // scale string gets a base discount of 0.
                    if (DataTypeFunctions.IsNumeric(sDiscount))
                        fDiscount = DataTypeFunctions.gcCCur(sDiscount);

                    // Traced through the SQL below, with bPriceGroupCustomer true the fixed group
                    // ends up in the PriceGroupCustomer column and the row's group in
                    // PriceGroupProduct; false reverses this. The event parameters use the same
                    // mapping.
                    if (bPriceGroupCustomer)
                    {
                        sPriceGroupProduct = sPriceGroupFix;
                        sPriceGroupCustomer = sPriceGroup;
                    }
                    else
                    {
                        sPriceGroupProduct = sPriceGroup;
                        sPriceGroupCustomer = sPriceGroupFix;
                    }

                    DynamicObject oParms2 = new DynamicObject();
                    oParms2.set_Prop("MainMatrixID", lMainMatrixID);
                    oParms2.set_Prop("PriceGroupCustomer", sPriceGroupProduct);
                    oParms2.set_Prop("PriceGroupProduct", sPriceGroupCustomer);
                    oParms2.set_Prop("Discount", sDiscount);                    
                    oParms2.set_Prop("DiscountScale", sDiscountScale);

                    // If a handler returns false and sets ExitFunction, the transaction is rolled
                    // back, which undoes rows already saved in this call, and false is returned. A
                    // false result without ExitFunction lets the row be saved anyway.
                    if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DiscountMatrix", "UpdateDiscountMatrix", "", oParms2))
                    {
                        if (oParms2.get_bProp("ExitFunction", false) == true)
                        {
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                            return false;
                        }
                    }

                    // An empty discount with an empty or N scale deletes every row for the pair in
                    // this matrix, base and scale rows alike.
                    if ((sDiscount.bIsNullOrEmpty()) && ((sDiscountScale.bIsNullOrEmpty()) || (sDiscountScale == "N")))
                        DataMethods2.glDBDelete(oClientInfo, "tdDiscountmatrix",
                            "PriceGroupCustomer=" + sPriceGroupProduct.gs2Sql() +
                            " AND PriceGroupProduct=" + (sPriceGroupCustomer.gs2Sql()) +
                            " AND MainMatrixID=" + lMainMatrixID.ToString());
                    else
                    {
                        // The base row is updated when it exists; an update result of 0 means none
                        // matched, and a new row is inserted with Quantity 0 and a key from
                        // glGetNextRecordID.
                        if (DataMethods2.glDBUpdate(
                            oClientInfo, "tdDiscountMatrix",
                            "Discount=" + DataTypeFunctions.Str(fDiscount),
                            "PriceGroupCustomer=" + sPriceGroupProduct.gs2Sql() +
                            " AND PriceGroupProduct=" + sPriceGroupCustomer.gs2Sql() +
                            " AND Quantity=0 AND MainMatrixID=" + lMainMatrixID.ToString()
                            ) == 0)
                            DataMethods2.glDBExecute(
                                oClientInfo,
                                "INSERT INTO tdDiscountMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Discount, MainMatrixID) VALUES (" +
                                RecordID.glGetNextRecordID(oClientInfo, "tdDiscountMatrix") + ", " +
                                (sPriceGroupCustomer.gs2Sql()) + ", " + (sPriceGroupProduct.gs2Sql()) + ", " +
                                "0, " + DataTypeFunctions.Str(fDiscount) + ", " + lMainMatrixID.ToString() + ")");
                    }

                    // N keeps the stored scale rows; any other value, including empty, deletes
                    // them and rebuilds from the string.
                    if (sDiscountScale != "N")
                    {
                        DataMethods2.glDBDelete(
                            oClientInfo, "tdDiscountMatrix",
                            "PriceGroupCustomer=" + sPriceGroupProduct.gs2Sql() +
                            " AND PriceGroupProduct=" + sPriceGroupCustomer.gs2Sql() + " AND Quantity<>0 AND MainMatrixID=" + lMainMatrixID.ToString());

                        if (sDiscountScale.bIsNotNullOrEmpty())
                        {

                            // Scales are #-separated quantity;discount pairs, and entries with
                            // quantity 0 are skipped so only the base row has Quantity 0. Example:
                            // "10;5#0;3#20;x" inserts Quantity 10 Discount 5 and Quantity 20
                            // Discount 0, and skips 0;3.
                            sDiscountScaleDummy = StringFunctions.Split(sDiscountScale, "#");
                            for (lLoop = 0; lLoop <= BasicFunctions.UBound(sDiscountScaleDummy); lLoop++)
                            {
                                sDummyArr = StringFunctions.Split(sDiscountScaleDummy[lLoop], ";");
                                if (sDummyArr.Length < 2) continue;

                                fDiscount = 0;
                                fVariant = 0;
                                if (DataTypeFunctions.IsNumeric(sDummyArr[1]))
                                    fDiscount = DataTypeFunctions.gcCCur(sDummyArr[1]);
                                if (DataTypeFunctions.IsNumeric(sDummyArr[0]))
                                    fVariant = DataTypeFunctions.gcCCur(sDummyArr[0]);

                                if (fVariant != 0)
                                {
                                    DataMethods2.glDBExecute(
                                                oClientInfo,
                                                "INSERT INTO tdDiscountMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Discount, MainMatrixID) VALUES (" +
                                                RecordID.glGetNextRecordID(oClientInfo, "tdDiscountMatrix") + ", " +
                                                (sPriceGroupCustomer.gs2Sql()) + ", " + (sPriceGroupProduct.gs2Sql()) + ", " +
                                                 DataTypeFunctions.Str(fVariant) + ", " + DataTypeFunctions.Str(fDiscount) + ", " + lMainMatrixID.ToString() + ")");
                                }
                            }
                        }
                    }
                }
            }

            // Rows with an empty group name were left untouched, and the commit's outcome is
            // returned.
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }
        

    }
}
