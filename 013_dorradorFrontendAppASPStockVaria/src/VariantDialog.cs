/*
 * Builds HTML fragments for editing product variants: an activation grid with validity dates,
 * price and discount grids with quantity-break tables per variant, a stock quantity grid and a
 * stock notification grid. It also turns a posted stock grid back into XML. Each dialog writer
 * reads the product's mandatory dimensions in OrderIndex order. With one or two of them it draws a
 * grid whose columns are the first dimension's values and whose rows are the second's; otherwise
 * it falls back to a list of combinations or to one combo per dimension. Grid inputs are named by
 * a variant key such as "3-7_5-2" (DimensionID-ValueID pairs joined by "_"), which StockVariant
 * resolves to a variant ID and which gsStockDialog2XML reads back from the posted txt fields. The
 * Configs XML written by gsStockDialog2XML is the shape mcGetXMLValue reads to pre-fill
 * gsWriteVariantStockDialog, and msNormalizeInit reduces the optional sInit filter to integer
 * pairs before the price, discount and notification writers use it.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Resources;
using System.Runtime.CompilerServices;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.FrontendSystem.AspTools;
using dorrador.BusinessTasks.Stock.StockVariants;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.FrontendApp.ASPStockVariants
{
    /// <summary>
    /// Every member shown is static and there is no shared field, so each call builds its markup
    /// from the database and its arguments alone. The writers return HTML strings, and behaviour in
    /// the browser is left to script functions named in the markup, such as SetDirty, mValidClick,
    /// mPriceListClick and mShow.
    /// </summary>
    public class VariantDialog
    {
        /// <summary>
        /// Writes the dialog for switching variants of lProductID on and off, with validity dates.
        /// It sets lType to 1 when it draws the grid (one or two mandatory dimensions) and to 2 for
        /// the per-dimension combo list. It returns "" when the product has no mandatory dimension,
        /// or when the column dimension has no unexpired value.
        /// </summary>
        public static string gsWriteVariantActivationDialog(ClientInfo oClientInfo, int lProductID, ref int lType)
        {
            Recordset ors, orsD, orsDV;
            string sFldName;
            int lOrder, lNr, lCount, lRowsDistribute;
            bool bFirst;
            string[] arrDim = null;
            string[] arrVal = null;
            string sValid;
            string[] arrValid;
            // All markup is appended to this buffer and its sString is the return value; an early
            // return of "" discards whatever was appended so far.
            FastString sb = new FastString();

            // lOrder counts the passes of the dimension loop below: pass 1 writes the header row,
            // pass 2 writes the data rows. Which branch a cell takes depends on this value.
            lOrder = 0;

            sValid = "";

            // Only dimensions of this product flagged Mandetory=-1 take part, ordered by
            // tdProductDimensions.OrderIndex. The first record becomes the column dimension of the
            // grid, and the second, if present, the row dimension.
            ors = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductDimensions.*", "tdProductDimensions INNER JOIN tdDimensions ON tdProductDimensions.DimensionID=tdDimensions.DimensionID", "ProductID=" + lProductID.ToString() + " AND Mandetory=-1", "", "tdProductDimensions.OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // One or two mandatory dimensions fit on the two axes of a grid. Zero, or three and
            // more, go to the else branch, which returns "" for zero and writes the combo list
            // otherwise.
            if (ors.RecordCount > 0 && ors.RecordCount < 3)
            {
                // lRowsDistribute is the number of rows the current pass writes: 1 for the header
                // pass, then the number of row labels in the data pass.
                lRowsDistribute = 1;
                // Tells the caller through the ref parameter that the grid layout was written.
                lType = 1;

                // Überschrift und Rahmen
                sb.bAppend("<DIV ID=divMatrix NAME=divMatrix style=\"width:100%;height:100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                // The outer frame is a table with a 10px spacer row, one cell that holds the inner
                // dialogTable, and a closing row of 100% height that takes up the remaining space
                // below the grid.
                sb.bAppend("<TABLE align=\"Top\" class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                sb.bAppend("<TR height=\"10px\"><TD></TD></TR>" + StringFunctions.vbCrLf());
                sb.bAppend("<TR><TD>" + StringFunctions.vbCrLf());

                // Farben und tabelle Header
                sb.bAppend("<TABLE class=\"dialogTable\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf());
                // The first pass never moves ors, so the second pass sees the same first dimension
                // again. In that second pass ors is stepped forward to load row labels and stepped
                // back, and after its rows are written ors is run to EOF. The loop therefore runs
                // exactly twice, unless it returns early, and orsD holds the column dimension's
                // values in both passes.
                while (!ors.EOF)
                {
                    //Ausgabe Spaltennamen
                    orsD = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // A column dimension without any unexpired value ends the whole dialog with an
                    // empty string, and the frame markup already appended is dropped.
                    if (orsD.EOF) return "";

                    // Integer percent width of each value column, leaving one share for the label
                    // column. With 4 values: 100/5-1 = 19, so each cell is 19% wide and the rest
                    // is left to the spacer cells.
                    lCount = 100 / (orsD.RecordCount + 1) - 1;

                    lOrder += 1;
                    // Only the data pass prepares the row axis; the header pass keeps
                    // lRowsDistribute at 1 and writes a single header row.
                    if (lOrder == 2)
                    {
                        // Moves to the second mandatory dimension, if there is one, to read its
                        // values as row labels.
                        ors.MoveNext();
                        // Reset so that the loop below numbers the row labels from 1.
                        lRowsDistribute = 0;

                        // Single-dimension product: one data row labelled with the translated
                        // "Aktiv". Its arrDim entry is empty, and that later makes the field key
                        // use the column part only.
                        if (ors.EOF)
                        {
                            // Both arrays are used from index 1. Index 0 stays unused, so a size
                            // of 2 holds the single row.
                            arrDim = new string[1 + 1];
                            arrVal = new string[1 + 1];
                            arrDim[1] = "";
                            arrVal[1] = Dictionary.gsTranslate(oClientInfo, "Aktiv");
                            lRowsDistribute = 1;
                        }
                        else
                        {
                            // Row labels are the second dimension's unexpired values, sorted by
                            // OrderIndex and then ValueDesc, the same order the columns use.
                            orsDV = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            // Sized RecordCount+1 so that lRowsDistribute can index from 1 up to
                            // RecordCount.
                            arrDim = new string[orsDV.RecordCount + 1];
                            arrVal = new string[orsDV.RecordCount + 1];
                            while (!orsDV.EOF)
                            {
                                lRowsDistribute += 1;
                                // arrDim keeps the row part of each variant key as
                                // "DimensionID-ValueID". For example, value 2 of dimension 5 gives
                                // "5-2".
                                arrDim[lRowsDistribute] = Convert.ToString(ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue);
                                // Descriptions are HTML-encoded once here, so arrVal can go
                                // straight into label cells and title attributes later without
                                // encoding again.
                                arrVal[lRowsDistribute] = WebUtility.HtmlEncode(orsDV.get_Fields("ValueDesc").sValue);
                                orsDV.MoveNext();
                            }
                        }
                        // Returns ors to the first dimension so that ors.get_Fields("DimensionID")
                        // in the row loop names the column dimension. With only one dimension,
                        // MoveNext went to EOF and this step lands back on that single record.
                        ors.MovePrevious();
                    }

                    // Werte für Daten ermitteln
                    bool bRowOdd = false;
                    // lNr runs from 1 to lRowsDistribute and matches the 1-based arrDim and
                    // arrVal. Rows alternate backgrounds: bRowOdd starts false, so the first row
                    // is plain, the second gets #f0f0f0, and so on.
                    for (lNr = 1; lNr <= lRowsDistribute; lNr++)
                    {

                        //Ausgabe Zeilennamen und Zeileneinträge
                        bFirst = true;
                        sb.bAppend("<TR ");
                        if (bRowOdd) sb.bAppend(" style='background-color:#f0f0f0;' ");
                        bRowOdd = !bRowOdd;
                        sb.bAppend(">" + StringFunctions.vbCrLf());
                        // Walks every column value for the current row. orsD is rewound with
                        // MoveFirst after the row, so the next row walks the same values again.
                        while (!orsD.EOF)
                        {
                            // The header pass writes a blank corner, then for each column value a
                            // check box calling mSetColumn with the ValueID, the value's
                            // description, and a "..." button with hidden From/To inputs for
                            // validity dates covering the whole column.
                            if (lOrder == 1)
                            {
                                if (bFirst)
                                {
                                    // The corner spans two columns, followed by a 1% spacer.
                                    // Together they line up with the label cell and the "..." cell
                                    // that each data row starts with.
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\"></TD>" + StringFunctions.vbCrLf());
                                    sb.bAppend("<TD class=\"dlgField\" width=\"1%\"></TD>" + StringFunctions.vbCrLf());
                                    bFirst = false;
                                }
                                // Column key "DimensionID-ValueID", used in the cmdAll,
                                // txtAllValidFrom and txtAllValidTo ids of this column.
                                sFldName = ors.get_Fields("DimensionID").sValue + "-" + orsD.get_Fields("ValueID").lValue;
                                sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\"><DIV Align=\"center\"><DIV><INPUT TYPE=CHECKBOX onClick=\"mSetColumn(" + orsD.get_Fields("ValueID").lValue + ",this.checked)\" ID=chk NAME=chk></INPUT></DIV>" + WebUtility.HtmlEncode(orsD.get_Fields("ValueDesc").sValue) + "</DIV>" + StringFunctions.vbCrLf());
                                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                // mValidClick gets the key with an "All" prefix here, while the
                                // single cells below pass a "chk" prefix. The prefix tells
                                // column-wide fields apart from the fields of one cell.
                                sb.bAppend("<TD class=\"entryField\" width=\"1%\" ALIGN=\"center\"><BUTTON ID=cmdAll" + sFldName + " NAME=cmdAll" + sFldName + " OnClick=\"mValidClick('All" + sFldName + "');return false;\">...</BUTTON>" + StringFunctions.vbCrLf());
                                sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtAllValidFrom" + sFldName + " NAME=txtAllValidFrom" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf());
                                sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtAllValidTo" + sFldName + " NAME=txtAllValidTo" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf());
                                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                            }
                            else
                            {
                                // The first cell of each data row holds the row label and a check
                                // box calling mSetRow with lNr. lNr is the same number that
                                // appears in the "rowN" class of that row's cell check boxes.
                                if (bFirst)
                                {
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\" style='min-width:200px;'  >" + StringFunctions.vbCrLf());
                                    sb.bAppend("<DIV Align=\"center\"><INPUT TYPE=CHECKBOX onClick=\"mSetRow(" + lNr + ",this.checked)\" ID=chk NAME=chk></INPUT>&nbsp;");
                                    sb.bAppend(arrVal[lNr] + "</DIV>" + StringFunctions.vbCrLf());
                                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());

                                    // A single-dimension product has an empty arrDim entry, so its
                                    // one row gets an empty spacer cell instead of a validity
                                    // button for the whole row.
                                    if (Extensions.bIsNullOrEmpty(arrDim[lNr]))
                                    {
                                        sb.bAppend("<TD class=\"dlgField\" width=\"1%\" ALIGN=\"center\">" + StringFunctions.vbCrLf());
                                        sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    }
                                    else
                                    {
                                        // Validity button and hidden From/To inputs for the whole
                                        // row, keyed by the row's "DimensionID-ValueID" as in the
                                        // column header.
                                        sb.bAppend("<TD class=\"entryField\" width=\"1%\" ALIGN=\"center\"><BUTTON ID=cmdAll" + arrDim[lNr] + " NAME=cmdAll" + arrDim[lNr] + " OnClick=\"mValidClick('All" + arrDim[lNr] + "');return false;\">...</BUTTON>" + StringFunctions.vbCrLf());
                                        sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtAllValidFrom" + arrDim[lNr] + " NAME=txtAllValidFrom" + arrDim[lNr] + " ></INPUT>" + StringFunctions.vbCrLf());
                                        sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtAllValidTo" + arrDim[lNr] + " NAME=txtAllValidTo" + arrDim[lNr] + " ></INPUT>" + StringFunctions.vbCrLf());
                                        sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    }
                                    bFirst = false;
                                }
                                // The variant key is the column part, then "_" and the row part.
                                // Column value 7 of dimension 3 in the row for value 2 of
                                // dimension 5 gives "3-7_5-2"; with one dimension it is just
                                // "3-7".
                                if (Extensions.bIsNullOrEmpty(arrDim[lNr]))
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                else
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue + "_" + arrDim[lNr];

                                // Check
                                int lVariantID = StockVariant.glGetVariantID(oClientInfo, lProductID, sFldName);

                                // The check box is pre-checked when gbGetVariantStatus reports the
                                // variant active for new DateTime(0). It is named chk plus the
                                // key, and its title shows the column and row descriptions. Its
                                // classes "rowN columnV" carry the same numbers that mSetRow and
                                // mSetColumn receive.
                                sb.bAppend("<TD COLSPAN=\"2\" class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT TYPE=CHECKBOX TITLE=\"" + WebUtility.HtmlEncode(orsD.get_Fields("ValueDesc").sValue) + " &#13;&#13;" + arrVal[lNr] + "\" class=\"row" + lNr + " column" + orsD.get_Fields("ValueID").lValue + "\" onClick=\"SetDirty()\" ID=chk" + sFldName + " NAME=chk" + sFldName + "" + ((StockVariant.gbGetVariantStatus(oClientInfo, lProductID, lVariantID, new DateTime(0))) ? " Checked" : "" + "") + "></INPUT>" + StringFunctions.vbCrLf());
                                // gsGetVariantValid's text is split on "_". Part 0 fills the
                                // hidden txtValidFrom and part 1 fills txtValidTo below, so both
                                // indexes are read.
                                arrValid = StringFunctions.Split(StockVariant.gsGetVariantValid(oClientInfo, lProductID, lVariantID), "_");
                                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                // The "..." button passes "chk" plus the key to mValidClick, the
                                // same name as the cell's check box, with the hidden From/To pair
                                // next to it.
                                sb.bAppend("<TD class=\"entryField\" width=\"1%\" ALIGN=\"center\"><BUTTON ID=cmdchk" + sFldName + " NAME=cmdchk" + sFldName + " OnClick=\"mValidClick('chk" + sFldName + "');return false;\">...</BUTTON>" + StringFunctions.vbCrLf());
                                sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtValidFrom" + sFldName + " NAME=txtValidFrom" + sFldName + " Value=" + arrValid[0] + "></INPUT>" + StringFunctions.vbCrLf());
                                sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtValidTo" + sFldName + " NAME=txtValidTo" + sFldName + " Value=" + arrValid[1] + "></INPUT>" + StringFunctions.vbCrLf());
                                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                            }
                            orsD.MoveNext();
                        }
                        sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                        // Rewinds the column values so that the next row, or the next pass, starts
                        // at the first column again.
                        orsD.MoveFirst();
                    }
                    // After the data pass ors is run to EOF, which ends the outer loop. The header
                    // pass skips this step, so the loop comes round once more for the data pass.
                    if (lOrder > 1)
                    {
                        while (!ors.EOF) ors.MoveNext();
                    }
                }

                // Tabellen End-Kennungen
                sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                // These close the cell and row that hold the inner grid table inside the outer
                // frame.
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                // Unterer Rahmen (leer für automatischen Inhalt beim Scrollen)
                sb.bAppend("<TR height=\"100%\">" + StringFunctions.vbCrLf());
                sb.bAppend("     <TD>" + StringFunctions.vbCrLf());
                sb.bAppend("     </TD>" + StringFunctions.vbCrLf());
                sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                // Closes the outer frame table and the scrolling divMatrix container opened at the
                // start of the grid branch.
                sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                sb.bAppend("</DIV>");
            }
            else
            {

                // lType is set to 2 before the empty check, so a product without mandatory
                // dimensions returns "" with lType 2.
                lType = 2;
                if (ors.RecordCount == 0) { return ""; }

                //*** Überschrift und Rahmen
                sb.bAppend("<DIV ID=divMatrixNo Name=divMatrixNo align=\"Top\" style=\"WIDTH:100%;HEIGHT:100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                // Same frame as the grid, but inside divMatrixNo, so the two layouts can be told
                // apart by container id.
                sb.bAppend("<TABLE class=\"borderTable\" align=\"Top\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                sb.bAppend("<TR height=\"10px\"><TD></TD></TR>" + StringFunctions.vbCrLf());
                sb.bAppend(" <TR align=\"Top\">" + StringFunctions.vbCrLf());
                sb.bAppend("     <TD align=\"Top\" width=\"100%\">" + StringFunctions.vbCrLf());

                // Farben und tabelle Header
                sb.bAppend("         <TABLE  align=\"Top\" class=\"dialogTable\" style=\"width:100%\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf());
                // One row per mandatory dimension: the dimension description from tdDimensions,
                // then a combo named cboAll plus the DimensionID, filled by AspCombo from the
                // "DimensionValues" source for that dimension.
                while (!ors.EOF)
                {
                    // Ausgabe Dimensionsname
                    sFldName = DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions", "DimensionID=" + ors.get_Fields("DimensionID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sb.bAppend("<TR>");
                    sb.bAppend("     <TD class=\"dlgField\" style=\"width:20%;ALIGN:right\">" + StringFunctions.vbCrLf());
                    // The description comes from the database and is HTML-encoded before it goes
                    // into the cell.
                    sb.bAppend(WebUtility.HtmlEncode(sFldName) + StringFunctions.vbCrLf());
                    sb.bAppend("     </TD>");

                    // Auswahl Combo
                    sb.bAppend("     <TD class=\"entryField\" width=\"*\" COLSPAN=\"2\">");
                    // The combo calls mBeforeChangeCombo on click and mChangeCombo on change, so
                    // the page's script sees both the old and the new choice.
                    sb.bAppend(AspCombo.gsWriteDataCombo(oClientInfo, "cboAll" + ors.get_Fields("DimensionID").lValue, "DimensionValues", "style=\"width:100%\" onChange=\"mChangeCombo()\" onClick=\"mBeforeChangeCombo()\"", ors.get_Fields("DimensionID").sValue, "") + StringFunctions.vbCrLf());
                    sb.bAppend("     </TD>");
                    sb.bAppend("</TR>");
                    ors.MoveNext();
                    if (!ors.EOF) sValid += "_";

                }

                // Ausgabe Spaltennamen
                sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                // In the list layout one Aktiv check box and one validity pair stand for the whole
                // product. Their states come from the variant that glGetVariantID returns for
                // sValid.
                sb.bAppend("<TD class=\"dlgField\" ALIGN=\"right\">" + Dictionary.gsTranslate(oClientInfo, "Aktiv") + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("<TD class=\"entryField\" ALIGN=\"left\" COLSPAN=\"2\">");
                sb.bAppend("<INPUT TYPE=CHECKBOX OnClick=\"SetDirty()\" ID=chkAktiv NAME=chkAktiv" + ((StockVariant.gbGetVariantStatus(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, sValid), new DateTime(0))) ? " checked" : "" + "") + "></INPUT>" + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                // Von Daten
                arrValid = StringFunctions.Split(StockVariant.gsGetVariantValid(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, sValid)), "_");
                sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                sb.bAppend("<TD class=\"dlgField\" ALIGN=\"right\">");
                sb.bAppend(Dictionary.gsTranslate(oClientInfo, "Gültig von") + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("<TD class=\"entryField\" ALIGN=\"left\">");
                sb.bAppend("<INPUT style=\"width:100%\" onChange=\"SetDirty()\" ID=txtValidFrom NAME=txtValidFrom Value=" + arrValid[0] + "></INPUT>" + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("<TD width=\"17px\" class=\"entryField\">" + StringFunctions.vbCrLf());
                // The "..." button opens gOpenCalendar with the field's current text and writes
                // the chosen date back into txtValidFrom through the callback. return false stops
                // the button from submitting.
                sb.bAppend("<BUTTON onClick=\"gOpenCalendar('GetDate',document.all.txtValidFrom.value,'','','4','','', function(sRes){document.all.txtValidFrom.value=sRes;});return false;\"  id=cmdValidFrom name=cmdValidFrom>...</BUTTON>");
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                // Bis Daten
                sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                sb.bAppend("<TD class=\"dlgField\" ALIGN=\"right\" width=\"20%\">");
                sb.bAppend(Dictionary.gsTranslate(oClientInfo, "Gültig bis") + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("<TD class=\"entryField\" ALIGN=\"left\" width=\"30%\">");
                sb.bAppend("<INPUT style=\"width:100%\" onChange=\"SetDirty()\" ID=txtValidTo NAME=txtValidTo Value=" + arrValid[1] + "></INPUT>" + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("<TD class=\"entryField\">" + StringFunctions.vbCrLf());
                // Same calendar call for txtValidTo.
                sb.bAppend("<BUTTON onClick=\"gOpenCalendar('GetDate',document.all.txtValidTo.value,'','','4','','',function(sRes){document.all.txtValidTo.value=sRes;});return false;\"  id=cmdValidTo name=cmdValidTo>...</BUTTON>");
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                // Tabellen End-Kennungen
                sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                // Unterer Rahmen (leer für automatischen Inhalt beim Scrollen)
                sb.bAppend("<TR height=\"100%\">" + StringFunctions.vbCrLf());
                sb.bAppend("     <TD>" + StringFunctions.vbCrLf());
                sb.bAppend("     </TD>" + StringFunctions.vbCrLf());
                sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                sb.bAppend("</DIV>");
            }

            // Returns the grid or list markup built above; the early exits return "" instead.
            return sb.sString;
        }
        /// <summary>
        /// Writes the price grid for lProductID. lDialogType chooses whose prices are shown,
        /// following the case comments below: 1 price list, 2 supplier, 3 customer, 4 project, 5
        /// supplier project, with lAddID the id of that list or partner. sInit optionally fixes
        /// some dimension values. lType is 1 for the grid and 2 for the list or selector.
        /// </summary>
        public static string gsWriteVariantPriceListDialog(ClientInfo oClientInfo, int lProductID, int lAddID, ref int lType, int lDialogType, string sInit = "")
        {
            Recordset ors, orsD, orsDV;
            FastString sb;
            string sFldName;
            int lOrder, lNr, lCount, lRowsDistribute;
            bool bFirst;
            string[] arrDim = null;
            string[] arrVal = null;
            string sValid;
            string[] arrValid, arrInnerValues;
            int lDec = 0;
            string sCurrUnit;
            int lVariantID;
            decimal cValue;
            int i;
            string sADDClauseProd = "";
            string sADDClauseDims = "";

            // sInit is reduced to integer "D-V" pairs before it goes into SQL clauses and field
            // ids below.
            sInit = msNormalizeInit(sInit);

            // Variantenfilter in den Dialog?
            if (Extensions.bIsNotNullOrEmpty(sInit))
            {
                // Each fixed pair removes its dimension from both queries, so the grid shows only
                // the dimensions not yet fixed. For example, sInit "4-9" adds " AND
                // tdProductDimensions.DimensionID<>4" for the product query and " AND
                // DimensionID<>4" for the value queries.
                arrInnerValues = StringFunctions.Split(sInit, "_");
                // UBound is the last index, so the loop covers every "_"-separated pair, including
                // the last.
                for (i = 0; i <= BasicFunctions.UBound(arrInnerValues); i++)
                {
                    arrValid = StringFunctions.Split(arrInnerValues[i], "-");
                    sADDClauseProd += " AND tdProductDimensions.DimensionID<>" + DataTypeFunctions.glCInt(arrValid[0]);
                    sADDClauseDims += " AND DimensionID<>" + DataTypeFunctions.glCInt(arrValid[0]);
                }
            }

            lOrder = 0;
            sb = new FastString();
            sValid = "";

            // Decimal places for the shown prices come from PriceDecimals of the chosen source
            // record, or 0 when there is none. The value -1 means "use CurrDecimals of the
            // record's currency", which defaults to 2. An lDialogType outside 1 to 5 leaves lDec
            // at 0.
            switch (lDialogType)
            {
                //Preisliste
                case 1:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdPriceLists", "PriceListID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Example: a price list with PriceDecimals 4 shows 4 decimals, while one with
                    // PriceDecimals -1 whose currency has CurrDecimals 3 shows 3.
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
                //Lieferant
                case 2:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
                //Debitor
                case 3:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdProductCustomers", "ProductID=" + lProductID + " AND CustomerID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProductCustomers", "ProductID=" + lProductID + " AND CustomerID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
                //Projekt
                case 4:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdProductProjects", "ProductID=" + lProductID + " AND ProjectID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProductProjects", "ProductID=" + lProductID + " AND ProjectID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
                //Projekt Lieferant
                case 5:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdSupplierProjectProducts", "ProductID=" + lProductID + " AND SupplierProjectID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdSupplierProjectProducts", "ProductID=" + lProductID + " AND SupplierProjectID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
            }
            // Same mandatory-dimension query as the activation dialog, with DimensionName added
            // for the selector layout and the dimensions fixed by sInit removed.
            ors = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductDimensions.*,DimensionName", "tdProductDimensions INNER JOIN tdDimensions ON tdProductDimensions.DimensionID=tdDimensions.DimensionID", "ProductID=" + lProductID + " AND Mandetory=-1" + sADDClauseProd, "", "tdProductDimensions.OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // One or two remaining dimensions give the grid; zero, or three and more, go to the
            // else branch.
            if (ors.RecordCount > 0 && ors.RecordCount < 3)
            {

                lRowsDistribute = 1;
                lType = 1;
                sb.bAppend("<DIV ID=divMatrix NAME=divMatrix style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                sb.bAppend("<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                sb.bAppend("<TR valign=top><TD>" + StringFunctions.vbCrLf());
                sb.bAppend("<TABLE class=\"dialogTable\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf());

                while (!ors.EOF)
                {
                    //Ausgabe Spaltennamen
                    orsD = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue + sADDClauseDims, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // A column dimension without unexpired values ends the dialog with "".
                    if (orsD.EOF) return "";

                    // The divisor here adds 2 instead of 1, leaving room for the extra cell: 3
                    // values give 100/5-1 = 19%.
                    lCount = 100 / (orsD.RecordCount + 2) - 1;

                    lOrder += 1;
                    if (lOrder == 2)
                    {
                        ors.MoveNext();
                        lRowsDistribute = 0;

                        // No second dimension remains, so there is one data row labelled with the
                        // translated "Preise" and an empty arrDim entry.
                        if (ors.EOF)
                        {
                            arrDim = new string[2];
                            arrVal = new string[2];
                            arrDim[1] = "";
                            arrVal[1] = Dictionary.gsTranslate(oClientInfo, "Preise");
                            lRowsDistribute = 1;
                        }
                        else
                        {
                            orsDV = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue + sADDClauseDims, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            arrDim = new string[orsDV.RecordCount + 1];
                            arrVal = new string[orsDV.RecordCount + 1];
                            while (!orsDV.EOF)
                            {
                                lRowsDistribute += 1;
                                // Row keys carry sInit in front when it is set. With sInit "4-9",
                                // value 2 of dimension 5 gives "4-9_5-2".
                                if (Extensions.bIsNullOrEmpty(sInit))
                                    arrDim[lRowsDistribute] = ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue;
                                else
                                    arrDim[lRowsDistribute] = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue;
                                arrVal[lRowsDistribute] = WebUtility.HtmlEncode(orsDV.get_Fields("ValueDesc").sValue);
                                orsDV.MoveNext();
                            }
                        }
                        // Back to the column dimension before rows are written, as in the
                        // activation dialog.
                        ors.MovePrevious();
                    }

                    // Werte für Daten ermitteln
                    for (lNr = 1; lNr <= lRowsDistribute; lNr++)
                    {


                        //Ausgabe Zeilennamen und Zeileneinträge
                        bFirst = true;
                        sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                        while (!orsD.EOF)
                        {
                            // The header pass writes only the blank corner and the column
                            // descriptions; this dialog has no column-wide controls.
                            if (lOrder == 1)
                            {
                                if (bFirst)
                                {
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\"></TD>" + StringFunctions.vbCrLf());
                                    bFirst = false;
                                }
                                if (Extensions.bIsNullOrEmpty(sInit))
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                else
                                    sFldName = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\"><DIV Align=\"center\">" + WebUtility.HtmlEncode(orsD.get_Fields("ValueDesc").sValue) + "</DIV>" + StringFunctions.vbCrLf());
                                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                            }
                            else
                            {
                                if (bFirst)
                                {
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\">" + StringFunctions.vbCrLf());
                                    sb.bAppend("<DIV Align=\"center\">" + arrVal[lNr] + "</DIV>" + StringFunctions.vbCrLf());
                                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    bFirst = false;
                                }
                                // Key of one price cell. With one remaining dimension it is
                                // "sInit_D-V" or just "D-V". With two it is the column part, "_"
                                // and the row key, so sInit ends up between them, for example
                                // "3-7_4-9_5-2".
                                if (Extensions.bIsNullOrEmpty(arrDim[lNr]))
                                {
                                    if (Extensions.bIsNullOrEmpty(sInit))
                                        sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                    else
                                        sFldName = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                }
                                else
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue + "_" + arrDim[lNr];

                                // Preis ermitteln
                                lVariantID = StockVariant.glGetVariantID(oClientInfo, lProductID, sFldName);
                                // An inactive variant gets an empty cell spanning two columns, the
                                // same width as the input cell plus the button cell of an active
                                // one, so columns stay aligned.
                                if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, lVariantID, new DateTime(0)) == false)
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"entryField\"></TD>");
                                else
                                {

                                    string cPrice = "";
                                    bool bExists = false;
                                    cValue = 0;
                                    // Only a positive variant ID is priced. When gcGetVariantPrice
                                    // sets bExists to false, the input stays blank instead of
                                    // showing 0.
                                    if (lVariantID > 0)
                                    {
                                        cValue = StockVariant.gcGetVariantPrice(oClientInfo, lProductID, lVariantID, lAddID, lDialogType, ref bExists);
                                        if (bExists) cPrice = DataTypeFunctions.gsFormatNumber(cValue, lDec);
                                    }

                                    // The price input is named txt plus the key. Next to it, a
                                    // "..." button passes the key to mPriceListClick and a hidden
                                    // txtPriceList input sits beside it.
                                    sb.bAppend("<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty()\" ID=txt" + sFldName + " NAME=txt" + sFldName + " VALUE=" + cPrice + "></INPUT>" + StringFunctions.vbCrLf());
                                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    sb.bAppend("<TD class=\"entryField\" width=\"1%\" ALIGN=\"center\"><BUTTON ID=cmdtxt" + sFldName + " NAME=cmdtxt" + sFldName + " OnClick=\"mPriceListClick('" + sFldName + "');return false;\">...</BUTTON>" + StringFunctions.vbCrLf());
                                    sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtPriceList" + sFldName + " NAME=txtPriceList" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf());
                                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                }
                            }
                            orsD.MoveNext();
                        }
                        sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                        orsD.MoveFirst();
                    }
                    // Ends the loop after the data pass, as in the activation dialog.
                    if (lOrder > 1)
                    {
                        while (!ors.EOF) ors.MoveNext();
                    }
                }

                // Tabellen End-Kennungen
                sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>");
            }
            else
            {
                // lType 2 marks the non-grid layouts; a product with no remaining mandatory
                // dimension returns "".
                lType = 2;
                if (ors.RecordCount == 0) { return ""; }

                // In this branch a fixed sInit leads to the list of remaining combinations;
                // without it the user first narrows the dimensions in the selector below.
                if (ors.RecordCount == 1 || Extensions.bIsNotNullOrEmpty(sInit))
                {
                    // ors is not read again in this branch, so it is closed before the list is
                    // built.
                    ors.Close();
                    sb.bAppend("<DIV ID=divMatrixNo Name=divMatrixNo style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                    sb.bAppend("<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TABLE class=\"dialogTable\" style=\"width:100%;height:100%\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf());
                    // Liste der Kombinationen
                    arrValid = StringFunctions.Split(StockVariant.gsGetVariantCombination(oClientInfo, lProductID, "", sADDClauseProd, sInit, true), ";");
                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"dlgField\" width=\"50%\"><DIV ID=divHeaderVariant NAME=divHeaderVariant>" + Dictionary.gsTranslate(oClientInfo, "Variante") + "</DIV></TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"dlgField\" width=\"40%\"><DIV ID=divHeaderPrice NAME=divHeaderPrice>" + Dictionary.gsTranslate(oClientInfo, "Preis") + "</DIV></TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"dlgField\" width=\"10%\"><DIV ID=divHeaderList NAME=divHeaderList>" + Dictionary.gsTranslate(oClientInfo, "Staffel") + "</DIV></TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    //Für jede Variante, immer 1 Zeile
                    for (lOrder = 0; lOrder <= BasicFunctions.UBound(arrValid) - 1; lOrder++)
                    {
                        // The loop stops one index before UBound, so the element after the last
                        // ";" is not used. Each active combination gets one row: its description,
                        // a price input and a "..." button for quantity breaks.
                        if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, arrValid[lOrder]), new DateTime(0)))
                        {
                            sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                            sb.bAppend("<TD class=\"entryField\" width=\"50%\"><DIV ID=div" + arrValid[lOrder] + " NAME=div" + arrValid[lOrder] + ">" + StockVariant.gsGetVariantDescCombination(oClientInfo, arrValid[lOrder]) + "</DIV></TD>" + StringFunctions.vbCrLf());
                            // The stored price comes from the gcGetVariantPrice overload without
                            // bExists and is formatted with two decimals.
                            sb.bAppend("<TD class=\"entryField\" width=\"40%\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtPrice" + arrValid[lOrder] + " NAME=txtPrice" + arrValid[lOrder] + " OnChange=\"SetDirty()\" VALUE=" + DataTypeFunctions.gsFormatNumber(StockVariant.gcGetVariantPrice(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, arrValid[lOrder]), lAddID, lDialogType), 2) + "></INPUT></TD>" + StringFunctions.vbCrLf());
                            sb.bAppend("<TD class=\"entryField\" width=\"10%\" ALIGN=\"center\"><BUTTON ID=cmdtxt" + arrValid[lOrder] + " NAME=cmdtxt" + arrValid[lOrder] + " OnClick=\"mPriceListClick('" + arrValid[lOrder] + "');return false;\">...</BUTTON>" + StringFunctions.vbCrLf());
                            sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtPriceList" + arrValid[lOrder] + " NAME=txtPriceList" + arrValid[lOrder] + " ></INPUT>" + StringFunctions.vbCrLf());
                            sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                            sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                        }
                    }
                    sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>");
                }
                else
                {
                    // Selector layout: one combo per dimension named dim plus the DimensionID,
                    // each with a translated "<Alle Werte>" entry, then a hint, a cmdShow button
                    // calling mShow, and an empty divDetail.
                    sb.bAppend("<TABLE class=\"borderTable\" style=\"width:100%;height=100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                    while (!ors.EOF)
                    {
                        sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                        sb.bAppend("<TD class=\"entryField\" width=\"10%\">");
                        sb.bAppend(WebUtility.HtmlEncode(ors.get_Item("DimensionName").sValue));
                        sb.bAppend("</TD>" + StringFunctions.vbCrLf());

                        sb.bAppend("<TD class=\"entryField\" width=\"90%\">" + StringFunctions.vbCrLf());
                        // The extra arguments true and "<Alle Werte>" add that entry to the combo
                        // on top of the dimension's values.
                        sb.bAppend(AspCombo.gsWriteDataCombo(oClientInfo, "dim" + ors.get_Item("DimensionID").lValue, "DimensionValues", "style=\"{width:100%;}\"", ors.get_Item("DimensionID").sValue, "", true, Dictionary.gsTranslate(oClientInfo, "<Alle Werte>")));
                        sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                        sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                        ors.MoveNext();
                    }

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend("&nbsp");
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"entryField\" align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend(Dictionary.gsTranslate(oClientInfo, "Wählen Sie hier bei mindestens einer Dimension einen Wert und bestätigen Sie dann mit Anzeigen."));
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"entryField\" align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend("<BUTTON ID=cmdShow NAME=cmdShow OnClick=\"mShow(); return false;\">");
                    sb.bAppend(Dictionary.gsTranslate(oClientInfo, "Anzeigen"));
                    sb.bAppend("</BUTTON>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend("&nbsp");
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR align=top height=\"100%\">" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD  align=top colspan=2>");
                    // divDetail is written empty, with scroll bars, as the area below the
                    // selector.
                    sb.bAppend("<DIV align=top ID=divDetail Name=divDetail style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                    sb.bAppend("</DIV>");//divDetail
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TABLE>");// gesamt
                }
            }
            // Returns the built markup, or "" from the early exits above.
            return sb.sString;
        }
        /// <summary>
        /// Writes the quantity-break price table for one variant, given by its key
        /// sVariantCombination. lType here is the source kind (1 to 5, as lDialogType above) and
        /// also chooses the price table. sDlgParams optionally carries the rows last entered in the
        /// dialog. The result is "" when the variant is not active.
        /// </summary>
        public static string gsWriteVariantPriceLists(ClientInfo oClientInfo, int lProductID, int lAddID, string sVariantCombination, string sDlgParams, int lType)
        {
            Recordset ors;
            string sContent, cVariantID;
            int lOrder, lRowsDistribute;
            int lErr;
            XmlDocument oDOMDoc;
            XmlNode oNode;
            int lLevel;
            decimal cPrice;
            cPrice = 0;
            decimal cQuantity;
            cQuantity = 0;
            int lDec = 0;
            string sCurrUnit;

            //Prüfung auf VK-Einheit
            switch (lType)
            {
                // Same decimal-place rule as gsWriteVariantPriceListDialog: PriceDecimals of the
                // source, and -1 falls back to CurrDecimals with default 2.
                case 1:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdPriceLists", "PriceListID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }

                    break;
                case 2:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProductSuppliers", "ProductID=" + lProductID + " AND SupplierID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
                case 3:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdProductCustomers", "ProductID=" + lProductID + " AND CustomerID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProductCustomers", "ProductID=" + lProductID + " AND CustomerID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
                case 4:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdProductProjects", "ProductID=" + lProductID + " AND ProjectID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProductProjects", "ProductID=" + lProductID + " AND ProjectID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
                case 5:
                    lDec = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdSupplierProjectProducts", "ProductID=" + lProductID + " AND SupplierProjectID=" + lAddID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lDec == -1)
                    {
                        sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdSupplierProjectProducts", "ProductID=" + lProductID + " AND SupplierProjectID=" + lAddID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    break;
            }

            //---------------------------------------
            lOrder = 0;
            sContent = "";
            // The variant ID is kept as text because it is concatenated into the SQL filters
            // below; glCInt turns it back into a number for the checks.
            cVariantID = DataTypeFunctions.gsCStr(StockVariant.glGetVariantID(oClientInfo, lProductID, sVariantCombination));
            lErr = 0;
            lRowsDistribute = 0;
            lLevel = 0;

            // Kurz prüfen, ob die eingegebene Variante überhaupt aktiv ist
            if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, DataTypeFunctions.glCInt(cVariantID), new DateTime(0)))
            {

                //Tabelle aufbauen
                sContent += "<DIV ID=divPriceList NAME=divPriceList style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf();
                sContent += "<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf();
                sContent += "<TR><TD>" + StringFunctions.vbCrLf();

                sContent += "<TABLE class=\"dialogTable\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf();
                //Spaltenkopf
                sContent += "<TR>" + StringFunctions.vbCrLf();
                // Header with the translated "Ab Menge" and "Preis"; the data rows below use the
                // same 120px widths.
                sContent += "<TD class=\"dlgField\" width=\"120px\"><DIV ID=divHeaderQuantity NAME=divHeaderQuantity>" + Dictionary.gsTranslate(oClientInfo, "Ab Menge") + "</DIV></TD>" + StringFunctions.vbCrLf();
                sContent += "<TD class=\"dlgField\" width=\"120px\"><DIV ID=divHeaderPrice NAME=divHeaderPrice>" + Dictionary.gsTranslate(oClientInfo, "Preis") + "</DIV></TD>" + StringFunctions.vbCrLf();
                sContent += "</TR>" + StringFunctions.vbCrLf();

                // Daten aus Dialog prüfen (sind die beiden letzten Spalten noch frei ?)
                if (sDlgParams != "undefined" && Extensions.bIsNotNullOrEmpty(sDlgParams))
                {
                    // sDlgParams is XML with a DlgParams element whose children are the dialog's
                    // inputs. The literal text "undefined" is treated like an empty value.
                    oDOMDoc = new XmlDocument();
                    // If the XML does not load, lErr stays 0 and the stored prices are read
                    // instead.
                    if (oDOMDoc.loadXML(sDlgParams))
                    {
                        oNode = oDOMDoc.selectSingleNode("DlgParams");
                        // Children are read in pairs: lLevel counts nodes, and every second node
                        // closes a pair. A node whose name contains txtQuantity sets the quantity,
                        // one containing txtPrice sets the price, and non-numeric text counts as
                        // 0.
                        foreach (XmlNode oSubNode in oNode.childNodes())
                        {
                            lLevel++;
                            if (StringFunctions.InStr(1, oSubNode.nodeName, "txtQuantity", true) > 0)
                            {
                                if (DataTypeFunctions.IsNumeric(oSubNode.text))
                                    cQuantity = DataTypeFunctions.gcCCur(oSubNode.text);
                                else
                                    cQuantity = 0;
                            }
                            if (StringFunctions.InStr(1, oSubNode.nodeName, "txtPrice", true) > 0)
                            {
                                if (DataTypeFunctions.IsNumeric(oSubNode.text))
                                    cPrice = DataTypeFunctions.gcCCur(oSubNode.text);
                                else
                                    cPrice = 0;
                            }
                            // Worked example: txtQuantity1=10, txtPrice1=2.5, txtQuantity2="",
                            // txtPrice2="". The first pair gives row 1 with 10 and 2.5 formatted
                            // to lDec places. The second pair is 0 and 0 and is dropped, so the
                            // row numbering stays without gaps.
                            if (lLevel == 2)
                            {
                                if (cPrice == 0 && cQuantity == 0)
                                    lLevel = 0;
                                else
                                {
                                    // lErr is both the number of rows written and the suffix of
                                    // the txtQuantityN and txtPriceN ids.
                                    lErr++;
                                    lLevel = 0;
                                    sContent += "<TR>" + StringFunctions.vbCrLf();
                                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtQuantity" + lErr + " NAME=txtQuantity" + lErr + " VALUE=" + cQuantity + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtPrice" + lErr + " NAME=txtPrice" + lErr + " VALUE=" + DataTypeFunctions.gsFormatNumber(cPrice, lDec) + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                                    sContent += "</TR>" + StringFunctions.vbCrLf();
                                }
                            }
                        }
                    }
                }
                // Variante bereits im Content ? Preise abfragen
                if (DataTypeFunctions.glCInt(cVariantID) != 0 && lErr == 0)
                {
                    // Stored prices are read only when the variant exists and the posted data gave
                    // no row, so posted values take precedence. Each lType reads its own table,
                    // keeps rows with Quantity>0, and sorts them by ascending quantity.
                    switch (lType)
                    {
                        case 1:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPriceListProducts", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND PriceListID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 2:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductSupplierPrices", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND SupplierID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 3:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductCustomerPrices", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND CustomerID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 4:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductProjectPrices", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND ProjectID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 5:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSupplierProjectProductPrices", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND SupplierProjectID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        // An unknown lType returns "" and drops the header already built.
                        default:
                            return "";
                    }

                    while (!ors.EOF)
                    {
                        lErr++;
                        //Zeileneinträge
                        sContent += "<TR>" + StringFunctions.vbCrLf();
                        // The quantity is written as stored text, and the price is formatted to
                        // lDec places.
                        sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtQuantity" + lErr + " NAME=txtQuantity" + lErr + " VALUE=" + ors.get_Fields("Quantity").sValue + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                        sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtPrice" + lErr + " NAME=txtPrice" + lErr + " VALUE=" + DataTypeFunctions.gsFormatNumber(ors.get_Fields("Price").cValue, lDec) + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                        sContent += "</TR>" + StringFunctions.vbCrLf();
                        ors.MoveNext();
                    }
                }
                // Anzahl Zeilen für Eingaben bereitstellen
                for (lRowsDistribute = lErr + 1; lRowsDistribute <= lErr + 5; lRowsDistribute++)
                {
                    // Five blank rows follow, numbered on from the last used row: after 3 stored
                    // rows they are 4 to 8, so ids never collide with filled rows.
                    sContent += "<TR>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtQuantity" + lRowsDistribute + " NAME=txtQuantity" + lRowsDistribute + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtPrice" + lRowsDistribute + " NAME=txtPrice" + lRowsDistribute + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();
                }

                // Tabellen End-Kennungen
                sContent += "</TABLE>" + StringFunctions.vbCrLf();
                // Closes the inner table, the frame cell and row, the frame table and
                // divPriceList.
                sContent += "</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>";
            }
            return sContent;
        }
        /// <summary>
        /// Writes the discount grid; it mirrors gsWriteVariantPriceListDialog, including the sInit
        /// filter, the grid, list and selector layouts, and lType. The differences: discounts come
        /// from gcGetVariantDiscount, the decimals are fixed at 2 for every source, and fields use
        /// txtDiscountList and mDiscountListClick.
        /// </summary>
        public static string gsWriteVariantDiscountListDialog(ClientInfo oClientInfo, int lProductID, int lAddID, ref int lType, int lDialogType, string sInit = "")
        {
            Recordset ors, orsD, orsDV;
            FastString sb;
            string sFldName;
            int lOrder, lNr, lCount, lRowsDistribute;
            bool bFirst;
            string[] arrDim = null;
            string[] arrVal = null;
            string sValid;
            string[] arrValid, arrInnerValues;
            int lDec;
            int lVariantID;
            decimal cValue;
            int i;
            string sADDClauseProd = "";
            string sADDClauseDims = "";

            // Reduces sInit to integer pairs, as in the price grid.
            sInit = msNormalizeInit(sInit);

            // Variantenfilter in den Dialog?
            if (Extensions.bIsNotNullOrEmpty(sInit))
            {
                // Each fixed pair removes its dimension from the product and value queries,
                // exactly as in the price grid.
                arrInnerValues = StringFunctions.Split(sInit, "_");
                for (i = 0; i <= BasicFunctions.UBound(arrInnerValues); i++)
                {
                    arrValid = StringFunctions.Split(arrInnerValues[i], "-");
                    sADDClauseProd += " AND tdProductDimensions.DimensionID<>" + DataTypeFunctions.glCInt(arrValid[0]);
                    sADDClauseDims += " AND DimensionID<>" + DataTypeFunctions.glCInt(arrValid[0]);
                }
            }

            lOrder = 0;
            sb = new FastString();
            sValid = "";

            // Discounts are always shown with two decimals; no source or currency lookup is made.
            lDec = 2;

            // Mandatory dimensions of the product minus those fixed by sInit, in OrderIndex order.
            ors = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductDimensions.*,DimensionName", "tdProductDimensions INNER JOIN tdDimensions ON tdProductDimensions.DimensionID=tdDimensions.DimensionID", "ProductID=" + lProductID + " AND Mandetory=-1" + sADDClauseProd, "", "tdProductDimensions.OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (ors.RecordCount > 0 && ors.RecordCount < 3)
            {

                lRowsDistribute = 1;
                lType = 1;
                sb.bAppend("<DIV ID=divMatrix NAME=divMatrix style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                sb.bAppend("<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                sb.bAppend("<TR><TD style=\"vertical-align:top\">" + StringFunctions.vbCrLf());
                sb.bAppend("<TABLE class=\"dialogTable\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf());

                while (!ors.EOF)
                {
                    //Ausgabe Spaltennamen
                    orsD = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue + sADDClauseDims, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // No unexpired value in the column dimension ends the dialog with "".
                    if (orsD.EOF) return "";

                    // Unlike the price grid, the divisor adds 1: 4 values give 100/5-1 = 19%.
                    lCount = 100 / (orsD.RecordCount + 1) - 1;

                    lOrder += 1;
                    if (lOrder == 2)
                    {
                        ors.MoveNext();
                        lRowsDistribute = 0;

                        if (ors.EOF)
                        {
                            arrDim = new string[2];
                            arrVal = new string[2];
                            arrDim[1] = "";
                            // A single remaining dimension gives one row labelled with the
                            // translated "Rabatte".
                            arrVal[1] = Dictionary.gsTranslate(oClientInfo, "Rabatte");
                            lRowsDistribute = 1;
                        }
                        else
                        {
                            orsDV = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue + sADDClauseDims, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            arrDim = new string[orsDV.RecordCount + 1];
                            arrVal = new string[orsDV.RecordCount + 1];
                            while (!orsDV.EOF)
                            {
                                lRowsDistribute += 1;
                                // Row keys carry sInit in front when it is set, as in the price
                                // grid.
                                if (Extensions.bIsNullOrEmpty(sInit))
                                    arrDim[lRowsDistribute] = ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue;
                                else
                                    arrDim[lRowsDistribute] = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue;
                                arrVal[lRowsDistribute] = WebUtility.HtmlEncode(orsDV.get_Fields("ValueDesc").sValue);
                                orsDV.MoveNext();
                            }
                        }
                        // Returns to the column dimension before rows are written.
                        ors.MovePrevious();
                    }

                    // Werte für Daten ermitteln
                    for (lNr = 1; lNr <= lRowsDistribute; lNr++)
                    {


                        //Ausgabe Zeilennamen und Zeileneinträge
                        bFirst = true;
                        sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                        while (!orsD.EOF)
                        {
                            if (lOrder == 1)
                            {
                                if (bFirst)
                                {
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\"></TD>" + StringFunctions.vbCrLf());
                                    bFirst = false;
                                }
                                if (Extensions.bIsNullOrEmpty(sInit))
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                else
                                    sFldName = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\"><DIV Align=\"center\">" + WebUtility.HtmlEncode(orsD.get_Fields("ValueDesc").sValue) + "</DIV>" + StringFunctions.vbCrLf());
                                sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                            }
                            else
                            {
                                if (bFirst)
                                {
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"dlgField\" width=\"" + lCount + "%\">" + StringFunctions.vbCrLf());
                                    sb.bAppend("<DIV Align=\"center\">" + arrVal[lNr] + "</DIV>" + StringFunctions.vbCrLf());
                                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    bFirst = false;
                                }
                                // Key of one discount cell, built the same way as in the price
                                // grid, so a combination has the same key in both dialogs.
                                if (Extensions.bIsNullOrEmpty(arrDim[lNr]))
                                {
                                    if (Extensions.bIsNullOrEmpty(sInit))
                                        sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                    else
                                        sFldName = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                }
                                else
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue + "_" + arrDim[lNr];

                                // Rabatt ermitteln
                                lVariantID = StockVariant.glGetVariantID(oClientInfo, lProductID, sFldName);
                                // An inactive variant gets an empty two-column cell, keeping
                                // columns aligned.
                                if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, lVariantID, new DateTime(0)) == false)
                                    sb.bAppend("<TD COLSPAN=\"2\" class=\"entryField\"></TD>");
                                else
                                {

                                    string cDiscount = "";
                                    bool bExists = false;
                                    cValue = 0;
                                    // Only a positive variant ID is looked up. bExists false
                                    // leaves the input blank.
                                    if (lVariantID > 0)
                                    {
                                        cValue = StockVariant.gcGetVariantDiscount(oClientInfo, lProductID, lVariantID, lAddID, lDialogType, ref bExists);
                                        if (bExists) cDiscount = DataTypeFunctions.gsFormatNumber(cValue, lDec);
                                    }

                                    sb.bAppend("<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty()\" ID=txt" + sFldName + " NAME=txt" + sFldName + " VALUE=" + cDiscount + "></INPUT>" + StringFunctions.vbCrLf());
                                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    // The "..." button passes the key to mDiscountListClick, with
                                    // a hidden txtDiscountList input beside it.
                                    sb.bAppend("<TD class=\"entryField\" width=\"1%\" ALIGN=\"center\"><BUTTON ID=cmdtxt" + sFldName + " NAME=cmdtxt" + sFldName + " OnClick=\"mDiscountListClick('" + sFldName + "');return false;\">...</BUTTON>" + StringFunctions.vbCrLf());
                                    sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtDiscountList" + sFldName + " NAME=txtDiscountList" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf());
                                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                                }
                            }
                            orsD.MoveNext();
                        }
                        sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                        orsD.MoveFirst();
                    }
                    // Ends the loop after the data pass.
                    if (lOrder > 1)
                    {
                        while (!ors.EOF) ors.MoveNext();
                    }
                }

                // Tabellen End-Kennungen
                sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                sb.bAppend("</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>");
            }
            else
            {
                // Non-grid layout: lType 2, and "" when no mandatory dimension remains.
                lType = 2;
                if (ors.RecordCount == 0) { return ""; }

                // With sInit set, every remaining active combination is listed on one row.
                if (ors.RecordCount == 1 || Extensions.bIsNotNullOrEmpty(sInit))
                {
                    ors.Close();
                    sb.bAppend("<DIV ID=divMatrixNo Name=divMatrixNo style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                    sb.bAppend("<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TABLE class=\"dialogTable\" style=\"width:100%;height:100%\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf());
                    // Liste der Kombinationen
                    arrValid = StringFunctions.Split(StockVariant.gsGetVariantCombination(oClientInfo, lProductID, "", sADDClauseProd, sInit, true), ";");
                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"dlgField\" width=\"50%\"><DIV ID=divHeaderVariant NAME=divHeaderVariant>" + Dictionary.gsTranslate(oClientInfo, "Variante") + "</DIV></TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"dlgField\" width=\"40%\"><DIV ID=divHeaderDiscount NAME=divHeaderDiscount>" + Dictionary.gsTranslate(oClientInfo, "Preis") + "</DIV></TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"dlgField\" width=\"10%\"><DIV ID=divHeaderList NAME=divHeaderList>" + Dictionary.gsTranslate(oClientInfo, "Staffel") + "</DIV></TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    //Für jede Variante, immer 1 Zeile
                    for (lOrder = 0; lOrder <= BasicFunctions.UBound(arrValid) - 1; lOrder++)
                    {
                        // The loop stops one index before UBound, skipping the element after the
                        // last ";"; inactive combinations get no row.
                        if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, arrValid[lOrder]), new DateTime(0)))
                        {
                            sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                            sb.bAppend("<TD class=\"entryField\" width=\"50%\"><DIV ID=div" + arrValid[lOrder] + " NAME=div" + arrValid[lOrder] + ">" + StockVariant.gsGetVariantDescCombination(oClientInfo, arrValid[lOrder]) + "</DIV></TD>" + StringFunctions.vbCrLf());
                            // The stored discount comes from the gcGetVariantDiscount overload
                            // without bExists and is formatted with two decimals.
                            sb.bAppend("<TD class=\"entryField\" width=\"40%\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtDiscount" + arrValid[lOrder] + " NAME=txtDiscount" + arrValid[lOrder] + " OnChange=\"SetDirty()\" VALUE=" + DataTypeFunctions.gsFormatNumber(StockVariant.gcGetVariantDiscount(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, arrValid[lOrder]), lAddID, lDialogType), 2) + "></INPUT></TD>" + StringFunctions.vbCrLf());
                            sb.bAppend("<TD class=\"entryField\" width=\"10%\" ALIGN=\"center\"><BUTTON ID=cmdtxt" + arrValid[lOrder] + " NAME=cmdtxt" + arrValid[lOrder] + " OnClick=\"mDiscountListClick('" + arrValid[lOrder] + "');return false;\">...</BUTTON>" + StringFunctions.vbCrLf());
                            sb.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtDiscountList" + arrValid[lOrder] + " NAME=txtDiscountList" + arrValid[lOrder] + " ></INPUT>" + StringFunctions.vbCrLf());
                            sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                            sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                        }
                    }
                    sb.bAppend("</TABLE>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>");
                }
                else
                {
                    // Selector layout with one "<Alle Werte>" combo per dimension, a hint, the
                    // cmdShow button and an empty divDetail, as in the price dialog.
                    sb.bAppend("<TABLE class=\"borderTable\" style=\"width:100%;height=100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf());
                    while (!ors.EOF)
                    {
                        sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                        sb.bAppend("<TD class=\"entryField\" width=\"10%\">");
                        sb.bAppend(WebUtility.HtmlEncode(ors.get_Item("DimensionName").sValue));
                        sb.bAppend("</TD>" + StringFunctions.vbCrLf());

                        sb.bAppend("<TD class=\"entryField\" width=\"90%\">" + StringFunctions.vbCrLf());
                        sb.bAppend(AspCombo.gsWriteDataCombo(oClientInfo, "dim" + ors.get_Item("DimensionID").lValue, "DimensionValues", "style=\"{width:100%;}\"", ors.get_Item("DimensionID").sValue, "", true, Dictionary.gsTranslate(oClientInfo, "<Alle Werte>")));
                        sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                        sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                        ors.MoveNext();
                    }

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend("&nbsp");
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"entryField\" align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend(Dictionary.gsTranslate(oClientInfo, "Wählen Sie hier bei mindestens einer Dimension einen Wert und bestätigen Sie dann mit Anzeigen."));
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD class=\"entryField\" align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend("<BUTTON ID=cmdShow NAME=cmdShow OnClick=\"mShow(); return false;\">");
                    sb.bAppend(Dictionary.gsTranslate(oClientInfo, "Anzeigen"));
                    sb.bAppend("</BUTTON>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD align=\"Center\" colspan=2>" + StringFunctions.vbCrLf());
                    sb.bAppend("&nbsp");
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());

                    sb.bAppend("<TR align=top height=\"100%\">" + StringFunctions.vbCrLf());
                    sb.bAppend("<TD  align=top colspan=2>");
                    sb.bAppend("<DIV align=top ID=divDetail Name=divDetail style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf());
                    sb.bAppend("</DIV>");//divDetail
                    sb.bAppend("</TD>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TR>" + StringFunctions.vbCrLf());
                    sb.bAppend("</TABLE>");// gesamt
                }
            }
            // Returns the built markup, or "" from the early exits.
            return sb.sString;
        }

        /// <summary>
        /// Writes the quantity-break discount table for one variant key. It follows
        /// gsWriteVariantPriceLists: posted rows from sDlgParams take precedence over stored rows,
        /// and five blank rows follow. Discount fields are named txtDiscountN, values use two
        /// decimals, and lType chooses the discount table.
        /// </summary>
        public static string gsWriteVariantDiscountLists(ClientInfo oClientInfo, int lProductID, int lAddID, string sVariantCombination, string sDlgParams, int lType)
        {
            Recordset ors;
            string sContent, cVariantID;
            int lOrder, lRowsDistribute;
            int lErr;
            XmlDocument oDOMDoc;
            XmlNode oNode;
            int lLevel;
            decimal cPrice;
            cPrice = 0;
            decimal cQuantity;
            cQuantity = 0;
            int lDec;

            //Prüfung auf VK-Einheit

            lDec = 2;
            //---------------------------------------
            lOrder = 0;
            sContent = "";
            // Variant ID as text for the SQL filters; a key without a variant gives an ID the
            // status check below rejects, and then "" is returned.
            cVariantID = DataTypeFunctions.gsCStr(StockVariant.glGetVariantID(oClientInfo, lProductID, sVariantCombination));
            lErr = 0;
            lRowsDistribute = 0;
            lLevel = 0;

            // Kurz prüfen, ob die eingegebene Variante überhaupt aktiv ist
            if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, DataTypeFunctions.glCInt(cVariantID), new DateTime(0)))
            {

                //Tabelle aufbauen
                sContent += "<DIV ID=divDiscountList NAME=divDiscountList style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf();
                sContent += "<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf();
                sContent += "<TR><TD>" + StringFunctions.vbCrLf();

                sContent += "<TABLE class=\"dialogTable\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf();

                //Spaltenkopf
                sContent += "<TR>" + StringFunctions.vbCrLf();
                sContent += "<TD class=\"dlgField\" width=\"120px\"><DIV ID=divHeaderQuantity NAME=divHeaderQuantity>" + Dictionary.gsTranslate(oClientInfo, "Ab Menge") + "</DIV></TD>" + StringFunctions.vbCrLf();
                // Second header column is the translated "Rabatt"; the ids mirror the price table.
                sContent += "<TD class=\"dlgField\" width=\"120px\"><DIV ID=divHeaderDiscount NAME=divHeaderDiscount>" + Dictionary.gsTranslate(oClientInfo, "Rabatt") + "</DIV></TD>" + StringFunctions.vbCrLf();
                sContent += "</TR>" + StringFunctions.vbCrLf();

                // Daten aus Dialog prüfen (sind die beiden letzten Spalten noch frei ?)
                if (sDlgParams != "undefined" && Extensions.bIsNotNullOrEmpty(sDlgParams))
                {
                    // Parsed only when sDlgParams is neither empty nor the text "undefined"; if
                    // loading fails, stored discounts are used instead.
                    oDOMDoc = new XmlDocument();
                    if (oDOMDoc.loadXML(sDlgParams))
                    {
                        oNode = oDOMDoc.selectSingleNode("DlgParams");
                        // Child nodes are read in pairs as in the price table. txtQuantity sets
                        // the quantity, txtDiscount sets the discount held in cPrice, and
                        // non-numeric text counts as 0.
                        foreach (XmlNode oSubNode in oNode.childNodes())
                        {
                            lLevel++;
                            if (StringFunctions.InStr(1, oSubNode.nodeName, "txtQuantity", true) > 0)
                            {
                                if (DataTypeFunctions.IsNumeric(oSubNode.text))
                                    cQuantity = DataTypeFunctions.gcCCur(oSubNode.text);
                                else
                                    cQuantity = 0;
                            }
                            if (StringFunctions.InStr(1, oSubNode.nodeName, "txtDiscount", true) > 0)
                            {
                                if (DataTypeFunctions.IsNumeric(oSubNode.text))
                                    cPrice = DataTypeFunctions.gcCCur(oSubNode.text);
                                else
                                    cPrice = 0;
                            }
                            // Every second node closes a pair. A pair with both values 0 is
                            // dropped; any other pair becomes row lErr.
                            if (lLevel == 2)
                            {
                                if (cPrice == 0 && cQuantity == 0)
                                    lLevel = 0;
                                else
                                {
                                    lErr++;
                                    lLevel = 0;
                                    sContent += "<TR>" + StringFunctions.vbCrLf();
                                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtQuantity" + lErr + " NAME=txtQuantity" + lErr + " VALUE=" + cQuantity + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtDiscount" + lErr + " NAME=txtDiscount" + lErr + " VALUE=" + DataTypeFunctions.gsFormatNumber(cPrice, lDec) + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                                    sContent += "</TR>" + StringFunctions.vbCrLf();
                                }
                            }
                        }
                    }
                }
                // Variante bereits im Content ? Rabatte abfragen
                if (DataTypeFunctions.glCInt(cVariantID) != 0 && lErr == 0)
                {
                    // Stored discounts are read only when the variant exists and no posted row was
                    // written. Each lType has its own table, filtered to Quantity>0 and sorted by
                    // quantity.
                    switch (lType)
                    {
                        case 1:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDiscountListProducts", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND DiscountListID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 2:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductSupplierDiscounts", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND SupplierID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 3:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductCustomerDiscounts", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND CustomerID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 4:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductProjectDiscounts", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND ProjectID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        case 5:
                            ors = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSupplierProjectProductDiscounts", "ProductID=" + lProductID + " AND VariantID=" + cVariantID + " AND SupplierProjectID=" + lAddID + " AND Quantity>0", "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            break;
                        // An unknown lType returns "" and drops the markup already built.
                        default:
                            return "";
                    }

                    while (!ors.EOF)
                    {
                        lErr++;
                        //Zeileneinträge
                        sContent += "<TR>" + StringFunctions.vbCrLf();
                        // Here the quantity is written from the decimal cValue, and the discount
                        // is formatted with two decimals.
                        sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtQuantity" + lErr + " NAME=txtQuantity" + lErr + " VALUE=" + ors.get_Fields("Quantity").cValue + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                        sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtDiscount" + lErr + " NAME=txtDiscount" + lErr + " VALUE=" + DataTypeFunctions.gsFormatNumber(ors.get_Fields("Discount").cValue, 2) + " OnChange=\"SetDirty()\" ></INPUT></TD>" + StringFunctions.vbCrLf();
                        sContent += "</TR>" + StringFunctions.vbCrLf();
                        ors.MoveNext();
                    }
                }
                // Anzahl Zeilen für Eingaben bereitstellen
                for (lRowsDistribute = lErr + 1; lRowsDistribute <= lErr + 5; lRowsDistribute++)
                {
                    // Five blank rows follow, numbered from lErr+1 to lErr+5.
                    sContent += "<TR>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtQuantity" + lRowsDistribute + " NAME=txtQuantity" + lRowsDistribute + " OnChange=\"SetDirty()\"></INPUT></TD>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"entryField\" width=\"120px\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txtDiscount" + lRowsDistribute + " NAME=txtDiscount" + lRowsDistribute + " OnChange=\"SetDirty()\"></INPUT></TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();
                }

                // Tabellen End-Kennungen
                sContent += "</TABLE>" + StringFunctions.vbCrLf();
                sContent += "</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>";
            }
            return sContent;
        }

        /// <summary>
        /// Writes the quantity-per-variant grid for lProductID, pre-filled from the Configs section
        /// of sXML, optionally read-only, and with extra "Alle" inputs when bShowAll is set. Only
        /// products with one or two mandatory dimensions get markup; zero, or three and more, give
        /// "". A before-event can replace the whole output.
        /// </summary>
        public static string gsWriteVariantStockDialog(ClientInfo oClientInfo, int lProductID, int lWarehouseID, string sXML, bool bShowAll)
        {
            // When the general property is true, the column and row values are limited to those
            // used by unexpired variants of this product.
            bool bUIStyle = GeneralProperties.gbGetGeneralProperty(oClientInfo, "VariantStockDialog_OnlyActiveVariants", false, 0, 0);
            // oDefData hands the inputs to before-event handlers. After the event the code reads
            // HTML, AddClauseDimension and AddClauseDimensionValues back from it.
            DynamicObject oDefData = new DynamicObject();
            oDefData.set_Prop("ProductID", lProductID);
            oDefData.set_Prop("WarehouseID", lWarehouseID);
            oDefData.set_Prop("XML", sXML);
            oDefData.set_Prop("ShowAll", bShowAll);

            // If the before-event returns false, the HTML property (default "") is returned and
            // nothing is built here.
            if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StockVariants", "WriteVariantStockDialog", "", oDefData) == false)
                return oDefData.get_sProp("HTML", "");

            Recordset ors, orsD, orsDV;
            string sContent;
            string sFldName, sVarString;
            int lOrder, lNr, lCount, lRowsDistribute;
            bool bFirst;
            string[] arrDim = null;
            string[] arrVal = null;
            string sValid;
            string[] arrValid;
            bool[] arrCheckColumns = null;
            string sCurrUnit;
            int lDec;
            int lMaxColumns = 0;
            int i;
            XmlDocument oDOMDoc;
            XmlNode oNodeParams;
            XmlNode oNodeConfigs;
            XmlNode oNode;
            bool bReadOnly = false;
            string sADDClauseDimension, sADDClauseDimensionValues;
            bool bRowAppended;
            // Read after the event, so clauses a handler added narrow the dimension and value
            // queries below.
            sADDClauseDimension = oDefData.get_sProp("AddClauseDimension", "");
            sADDClauseDimensionValues = oDefData.get_sProp("AddClauseDimensionValues", "");
            lOrder = 0;

            sContent = "";
            sValid = "";
            sVarString = "";

            // Decimal places come from the product's BaseDecimals. -1 falls back to CurrDecimals
            // of the product's currency, with default 2.
            lDec = DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lDec == -1)
            {
                sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProducts", "ProductID=" + lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            
            // Zusatzfilter für Dimensionen
            string sFilterDimension = "ProductID=" + lProductID + " AND Mandetory=-1";
            // gsClauseAnd appends the handler's clause to the base filter only when one was given.
            if (!string.IsNullOrEmpty(sADDClauseDimension)) sFilterDimension = Extensions.gsClauseAnd(sFilterDimension, sADDClauseDimension);
            ors = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductDimensions.*", "tdProductDimensions INNER JOIN tdDimensions ON tdProductDimensions.DimensionID=tdDimensions.DimensionID", sFilterDimension, "", "tdProductDimensions.OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The grid is built for one or two mandatory dimensions.
            if (ors.RecordCount > 0 && ors.RecordCount < 3)
            {

                // sXML must load, otherwise the text is logged and "" is returned. It is parsed
                // only in the grid branch.
                oDOMDoc = new XmlDocument();
                if (oDOMDoc.loadXML(sXML) == false)
                {
                    oClientInfo.LogSysEvent("Error reading gsWriteVariantStockDialog-sXML:" + sXML);
                    return "";
                }

                // Params and Configs are found anywhere in the document. Configs is later handed
                // to mcGetXMLValue to pre-fill each cell.
                oNodeParams = oDOMDoc.selectSingleNode("//Params");
                oNodeConfigs = oDOMDoc.selectSingleNode("//Configs");
                // "//ReadOnly" is an absolute XPath, so it matches a ReadOnly element anywhere in
                // the document, not only below Params. A missing node or empty text leaves
                // bReadOnly false; otherwise gbCBool converts the text.
                oNode = oNodeParams.selectSingleNode("//ReadOnly");
                if (oNode == null)
                    bReadOnly = false;
                else
                {
                    if (Extensions.bIsNotNullOrEmpty(oNode.text))
                        bReadOnly = DataTypeFunctions.gbCBool(oNode.text);
                }

                lRowsDistribute = 1;

                // Überschrift und Rahmen
                sContent += "<DIV ID=divMatrix NAME=divMatrix style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf();
                sContent += "<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf();
                sContent += "<TR><TD style=\"vertical-align:top\">" + StringFunctions.vbCrLf();

                // Farben und tabelle Header
                sContent += "<TABLE width=\"100%\" class=\"dialogTable\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf();
                while (!ors.EOF)
                {

                    //Ausgabe Spaltennamen
                    // Zusatzfilter für Dimensionswerte
                    string sSQLValuesFrom = "tdDimensionValues dv ";
                    string sFilterValues;
                    // With bUIStyle the values are joined to tdDimensionCombinations and to this
                    // product's tdProductVariants whose IsExpired is null or 0, so only values
                    // used by such variants become columns.
                    if (bUIStyle)
                    {
                        sSQLValuesFrom += "INNER JOIN tdDimensionCombinations dc ON dv.DimensionID=dc.DimensionID AND dv.ValueID=dc.DimensionValueID ";
                        sSQLValuesFrom += "INNER JOIN tdProductVariants pv ON dc.VariantID=pv.VariantID AND pv.ProductID=" + lProductID.ToString() + " AND ISNULL(pv.IsExpired,0)=0 ";
                        sFilterValues = "dv.IsExpired=0 AND dv.DimensionID=" + ors.get_Fields("DimensionID").lValue;
                        if (!string.IsNullOrEmpty(sADDClauseDimensionValues)) sFilterValues = Extensions.gsClauseAnd(sFilterValues, sADDClauseDimensionValues);
                        // DISTINCT is needed because a value joins once for every variant that
                        // uses it.
                        orsD = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT dv.*", sSQLValuesFrom, sFilterValues, "", "dv.OrderIndex,dv.ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    else
                    {
                        sFilterValues = "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue;
                        if (!string.IsNullOrEmpty(sADDClauseDimensionValues)) sFilterValues = Extensions.gsClauseAnd(sFilterValues, sADDClauseDimensionValues);
                        orsD = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", sFilterValues, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }

                    // A column dimension with no value left after filtering ends the dialog with
                    // "".
                    if (orsD.EOF) return "";

                    // Column width as in the activation grid: 100/(values+1)-1 percent.
                    lCount = 100 / (orsD.RecordCount + 1) - 1;

                    // Both are reset in each pass, so the array filled during the data pass
                    // decides which columns stay visible at the end.
                    lMaxColumns = orsD.RecordCount;
                    arrCheckColumns = new bool[lMaxColumns + 1];

                    lOrder += 1;
                    // The data pass loads the row labels from the second dimension and returns to
                    // the first.
                    if (lOrder == 2)
                    {
                        ors.MoveNext();
                        lRowsDistribute = 0;

                        if (ors.EOF)
                        {
                            arrDim = new string[2];
                            arrVal = new string[2];
                            arrDim[1] = "";
                            arrVal[1] = Dictionary.gsTranslate(oClientInfo, "Wert");
                            lRowsDistribute = 1;
                        }
                        else
                        {
                            // Row values come from the same source the columns use under bUIStyle.
                            if (bUIStyle)
                                orsDV = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT dv.*", sSQLValuesFrom, "dv.IsExpired=0 AND dv.DimensionID=" + ors.get_Fields("DimensionID").lValue, "", "dv.OrderIndex,dv.ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            else
                                orsDV = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            arrDim = new string[orsDV.RecordCount + 1];
                            arrVal = new string[orsDV.RecordCount + 1];
                            while (!orsDV.EOF)
                            {
                                lRowsDistribute += 1;
                                // Row part of the key, "DimensionID-ValueID" of the second
                                // dimension.
                                arrDim[lRowsDistribute] = ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue;
                                arrVal[lRowsDistribute] = WebUtility.HtmlEncode(orsDV.get_Fields("ValueDesc").sValue);
                                orsDV.MoveNext();
                            }
                        }
                        ors.MovePrevious();

                        // With bShowAll, an "Alle" row comes before the data rows: a label with
                        // the first dimension's description, txtAll inputs with hidden
                        // txtHAllStock fields for the columns, then two empty rows.
                        if (bShowAll)
                        {
                            sContent += "<TR>" + StringFunctions.vbCrLf();
                            sContent += "<TD  class=\"dlgField\" width=\"" + lCount + "%\">Alle(" + WebUtility.HtmlEncode(DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions", "DimensionID=" + orsD.get_Fields("DimensionID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData)) + ")</TD>" + StringFunctions.vbCrLf();
                            sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                            sContent += "<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty()\" ID=txtAll" + sFldName + " NAME=txtAll" + sFldName + "></INPUT>" + StringFunctions.vbCrLf();
                            sContent += "<INPUT TYPE=Text style=\"display:none\" ID=txtHAllStock" + sFldName + " NAME=txtHAllStock" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf();
                            sContent += "</TD>" + StringFunctions.vbCrLf();
                            sContent += "<TD></TD>" + StringFunctions.vbCrLf();
                            while (!orsD.EOF)
                            {
                                sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                sContent += "<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty()\" ID=txtAll" + sFldName + " NAME=txtAll" + sFldName + "></INPUT>" + StringFunctions.vbCrLf();
                                sContent += "<INPUT TYPE=Text style=\"display:none\" ID=txtHAllStock" + sFldName + " NAME=txtHAllStock" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf();
                                sContent += "</TD>" + StringFunctions.vbCrLf();
                                orsD.MoveNext();
                            }
                            orsD.MoveFirst();
                            sContent += "</TR>" + StringFunctions.vbCrLf();
                            sContent += "<TR>" + StringFunctions.vbCrLf();
                            sContent += "</TR>" + StringFunctions.vbCrLf();
                            sContent += "<TR>" + StringFunctions.vbCrLf();
                            sContent += "</TR>" + StringFunctions.vbCrLf();
                        }
                    }

                    // Werte für Daten ermitteln
                    for (lNr = 1; lNr <= lRowsDistribute; lNr++)
                    {
                        // bRowAppended decides whether the row is kept: the header row is always
                        // kept, and a data row is kept only when it holds at least one active
                        // variant.
                        bFirst = true;
                        bRowAppended = false;
                        // Each row is built in its own buffer so that it can be dropped whole.
                        FastString rowString = new FastString();
                        i = 0;
                        // Even row numbers get a #eee background.
                        if (lNr % 2 == 0)
                            rowString.bAppend("<TR style=\"background:#eee\" >" + StringFunctions.vbCrLf());
                        else
                            rowString.bAppend("<TR>" + StringFunctions.vbCrLf());
                        while (!orsD.EOF)
                        {
                            if (lOrder == 1)
                            {
                                // With bShowAll the header adds an "Alle" label cell. It peeks at
                                // the next dimension and names the second dimension when there is
                                // one, otherwise the first; ors is moved back in both cases.
                                if (bFirst)
                                {
                                    rowString.bAppend("<TD  class=\"dlgField\" width=\"" + lCount + "%\"></TD>" + StringFunctions.vbCrLf());
                                    if (bShowAll)
                                    {
                                        ors.MoveNext();
                                        if (ors.EOF)
                                        {
                                            ors.MovePrevious();
                                            rowString.bAppend("<TD  class=\"dlgField\" width=\"" + lCount + "%\">Alle(" + WebUtility.HtmlEncode(DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions", "DimensionID=" + orsD.get_Fields("DimensionID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData)) + ")</TD>" + StringFunctions.vbCrLf());
                                        }
                                        else
                                        {
                                            rowString.bAppend("<TD  class=\"dlgField\" width=\"" + lCount + "%\">Alle(" + WebUtility.HtmlEncode(DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions", "DimensionID=" + ors.get_Fields("DimensionID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData)) + ")</TD>" + StringFunctions.vbCrLf());
                                            ors.MovePrevious();
                                        }
                                        rowString.bAppend("<TD></TD>" + StringFunctions.vbCrLf());
                                    }
                                    bFirst = false;
                                }
                                sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                // Header cells carry the placeholder $COLDISPLAYi$ with column
                                // index i. It is replaced after all rows are built, when it is
                                // known whether the column has any active cell.
                                rowString.bAppend("<TD $COLDISPLAY" + i + "$ class=\"dlgField\" width=\"" + lCount + "%\"><DIV Align=\"center\">" + WebUtility.HtmlEncode(orsD.get_Fields("ValueDesc").sValue) + "</DIV>" + StringFunctions.vbCrLf());
                                rowString.bAppend("</TD>" + StringFunctions.vbCrLf());
                                bRowAppended = true;
                            }
                            else
                            {
                                if (bFirst)
                                {
                                    rowString.bAppend("<TD  class=\"dlgField\" width=\"" + lCount + "%\">" + StringFunctions.vbCrLf());
                                    rowString.bAppend("<DIV Align=\"center\">" + arrVal[lNr] + "</DIV>" + StringFunctions.vbCrLf());
                                    rowString.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    bFirst = false;
                                    // With bShowAll each data row gets a txtAll input and a hidden
                                    // txtHAllStock field after its label, and an empty spacer
                                    // cell.
                                    if (bShowAll)
                                    {
                                        sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                        rowString.bAppend("<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty()\" ID=txtAll" + sFldName + " NAME=txtAll" + sFldName + "></INPUT>" + StringFunctions.vbCrLf());
                                        rowString.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtHAllStock" + sFldName + " NAME=txtHAllStock" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf());
                                        rowString.bAppend("</TD>" + StringFunctions.vbCrLf());
                                        rowString.bAppend("<TD></TD>" + StringFunctions.vbCrLf());
                                    }
                                }
                                // Key of one cell: column part, "_" and row part, or just the
                                // column part when there is a single dimension.
                                if (Extensions.bIsNullOrEmpty(arrDim[lNr]))
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                else
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue + "_" + arrDim[lNr];

                                // Check
                                int lVariantID = StockVariant.glGetVariantID(oClientInfo, lProductID, sFldName);
                                
                                // Inactive cells also get the placeholder, so a column without any
                                // active variant can be hidden entirely, header included.
                                if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, lVariantID, new DateTime(0)) == false)
                                    rowString.bAppend("<TD $COLDISPLAY" + i + "$ class=\"entryField\"></TD>");
                                else
                                {
                                    bRowAppended = true;

                                    if (bReadOnly)
                                    {
                                        // The value is the quantity mcGetXMLValue finds in Configs
                                        // for this variant ID, formatted to lDec places. onfocusin
                                        // calls gShowInfo inside try/catch, so a page without that
                                        // function raises no script error.
                                        rowString.bAppend("<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT onfocusin=\"try{gShowInfo('" + sFldName + "')}catch(e){}\" OnChange=\"SetDirty()\" ID=txt" + sFldName + " NAME=txt" + sFldName + " VALUE=" + DataTypeFunctions.gsFormatNumber(mcGetXMLValue(oNodeConfigs, DataTypeFunctions.gsCStr(lVariantID)), lDec) + " ReadOnly></INPUT>" + StringFunctions.vbCrLf());
                                    }
                                    else
                                    {
                                        rowString.bAppend("<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT onfocusin=\"try{gShowInfo('" + sFldName + "')}catch(e){}\" OnChange=\"SetDirty()\" ID=txt" + sFldName + " NAME=txt" + sFldName + " VALUE=" + DataTypeFunctions.gsFormatNumber(mcGetXMLValue(oNodeConfigs, DataTypeFunctions.gsCStr(lVariantID)), lDec) + "></INPUT>" + StringFunctions.vbCrLf());
                                    }
                                    // Hidden txtStock input beside each cell. gsStockDialog2XML
                                    // skips fields with this prefix.
                                    rowString.bAppend("<INPUT TYPE=Text style=\"display:none\" ID=txtStock" + sFldName + " NAME=txtStock" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf());
                                    rowString.bAppend("</TD>" + StringFunctions.vbCrLf());
                                    // Marks column i as having an active cell, which keeps that
                                    // column visible.
                                    arrCheckColumns[i] = true;
                                }
                            }
                            orsD.MoveNext();
                            i++;
                        }
                        rowString.bAppend("</TR>" + StringFunctions.vbCrLf());
                        // Rows without any active variant are dropped here, along with their
                        // label.
                        if (bRowAppended == true)
                            sContent += rowString.sString;

                        orsD.MoveFirst();
                    }
                    if (lOrder > 1)
                    {
                        while (!ors.EOF) ors.MoveNext();
                    }
                }

                // Example: three columns where only columns 0 and 2 have an active cell.
                // $COLDISPLAY0$ and $COLDISPLAY2$ become a space, and $COLDISPLAY1$ becomes
                // style="display:none", hiding the header and empty cells of column 1.
                for (i = 0; i <= lMaxColumns; i++)
                {
                    if (arrCheckColumns[i])
                        sContent = StringFunctions.Replace(sContent, "$COLDISPLAY" + i + "$", " ", true);
                    else
                        sContent = StringFunctions.Replace(sContent, "$COLDISPLAY" + i + "$", " style=\"display:none\" ", true);
                }

                // Tabellen End-Kennungen
                sContent += "</TABLE>" + StringFunctions.vbCrLf();
                sContent += "</TD>" + StringFunctions.vbCrLf();
                sContent += "</TR>" + StringFunctions.vbCrLf();

                // Unterer Rahmen (leer für automatischen Inhalt beim Scrollen)
                sContent += "<TR height=\"100%\">" + StringFunctions.vbCrLf();
                sContent += "<TD>" + StringFunctions.vbCrLf();
                sContent += "</TD>" + StringFunctions.vbCrLf();
                sContent += "</TR>" + StringFunctions.vbCrLf();
                sContent += "</TABLE>" + StringFunctions.vbCrLf();
                sContent += "</DIV>";
            }

            else
            {
                // With three or more dimensions sContent is still "", so the method returns "" in
                // that case as well.
                if (ors.RecordCount == 0) { return ""; }
            }
            return sContent;
        }

        /// <summary>
        /// Turns the posted stock grid back into the XML of txtXMLValue. The text before
        /// &lt;Configs&gt; and after &lt;/Configs&gt; is kept, and Configs is rebuilt from the
        /// nonzero txt fields, with their sum set as the selected quantity.
        /// </summary>
        public static string gsStockDialog2XML(ClientInfo oClientInfo, XmlDocument oXMLDialog)
        {
            XmlDocument ResultDoc;
            XmlNode oNode;
            XmlDocument oDoc;
            string sTextKey;
            string sVariantCombination;
            string sNodeName;
            string XMLString = "";
            string sResultXMLString;
            string sXMLEnd;
            decimal cQuantity, cSum;
            cSum = 0;

            // The dialog must contain txtXMLValue, whose text is the XML to update. Without it the
            // dialog XML is logged and "" is returned.
            if (null == (oNode = oXMLDialog.selectSingleNode("//txtXMLValue")))
            {
                oClientInfo.LogSysEvent("gsStockDialog2XML:No txtXMLValue" + oXMLDialog.xml);
                return "";
            }

            // Splits the text into the head before "<Configs>" and the tail after "</Configs>",
            // which is 10 characters long. The old Configs content is dropped and rebuilt below.
            sResultXMLString = StringFunctions.Left(oNode.text, StringFunctions.InStr(1, oNode.text, "<Configs>", true) - 1);
            sXMLEnd = StringFunctions.Mid(oNode.text, StringFunctions.InStr(1, oNode.text, "</Configs>", true) + 10);

            oDoc = new XmlDocument();
            int iProductID;
            // The whole text must parse and contain a numeric ProductID, which glSetVariantID
            // needs below. Each failure is logged and returns "".
            if (oDoc.loadXML(oNode.text))
            {
                if (null == (oNode = oDoc.selectSingleNode("//ProductID")))
                {
                    oClientInfo.LogSysEvent("gsStockDialog2XML:1st - No ProductID" + oDoc.xml);
                    return "";
                }
                if (DataTypeFunctions.IsNumeric(oNode.text))
                    iProductID = DataTypeFunctions.glCInt(oNode.text);
                else
                {
                    oClientInfo.LogSysEvent("gsStockDialog2XML:2nd - No ProductID" + oDoc.xml);
                    return "";
                }
            }
            else
            {
                oClientInfo.LogSysEvent("gsStockDialog2XML:Error Reading XMLValue" + oDoc.parseError.reason);
                return "";
            }
            // DlgParams holds one child per posted field, named like the dialog's inputs.
            oNode = oXMLDialog.selectSingleNode("//DlgParams");
            // Only fields whose name starts with "txt" count, except txtStock..., txtAll...,
            // txtHAll... and txtXMLValue.
            // The rest of the name is the combination key, e.g. "txt3-7_5-2" gives "3-7_5-2".
            foreach (XmlNode oNode2 in oNode.childNodes())
            {
                if (!(StringFunctions.Left(oNode2.nodeName, 8) == "txtStock") && !(StringFunctions.Left(oNode2.nodeName, 6) == "txtAll") && !(StringFunctions.Left(oNode2.nodeName, 7) == "txtHAll"))
                {
                    if (!(StringFunctions.Left(oNode2.nodeName, 11) == "txtXMLValue"))
                    {
                        if (StringFunctions.Left(oNode2.nodeName, 3) == "txt")
                        {
                            sTextKey = StringFunctions.Mid(oNode2.nodeName, 4);
                            // Empty or zero values are skipped. Each other field adds one Variant
                            // element and its quantity to cSum. For example, txt3-7_5-2=4 and
                            // txt3-8_5-2=2.5 give cSum 6.5 and two Variant elements.
                            if (Extensions.bIsNotNullOrEmpty(oNode2.text) && DataTypeFunctions.gcCCur(oNode2.text) != 0)
                            {
                                cQuantity = DataTypeFunctions.gcCCur(oNode2.text);
                                // glSetVariantID turns the key into a variant ID. Quantity is
                                // written before VariantID, the order mcGetXMLValue depends on
                                // when it reads this XML back.
                                sVariantCombination = StockVariant.glSetVariantID(oClientInfo, iProductID, sTextKey).ToString();
                                cSum += cQuantity;
                                XMLString += "<Variant>";
                                XMLString += "<Quantity>" + DataTypeFunctions.gsCStr(cQuantity) + "</Quantity>";
                                XMLString += "<VariantID>" + DataTypeFunctions.gsCStr(sVariantCombination) + "</VariantID>";
                                XMLString += "<IdentGroups></IdentGroups>";
                                XMLString += "</Variant>";
                            }
                        }
                    }
                }
            }
            // The new Configs holds DividingExpected -1, QuantitySelected with the sum, and the
            // Variant elements, followed by the kept tail.
            sResultXMLString = sResultXMLString
                + "<Configs><DividingExpected>-1</DividingExpected><QuantitySelected>" + DataTypeFunctions.gsCStr(cSum) + "</QuantitySelected>" + XMLString + "</Configs>" + sXMLEnd;
            ResultDoc = new XmlDocument();
            // selectSingleNode("//Quantity") finds the first Quantity element in document order;
            // if the kept head holds one, that is the one set to cSum.
            if (ResultDoc.loadXML(sResultXMLString))
                ResultDoc.selectSingleNode("//Quantity").text = DataTypeFunctions.gsCStr(cSum);

            return ResultDoc.xml;
        }

        /// <summary>
        /// Convenience overload: division 0 and lType 0.
        /// </summary>
        public static string gsWriteVariantStockNotificationDialog(ClientInfo oClientInfo, int lProductID, bool bShowAll, string sInit="")
        {
            return gsWriteVariantStockNotificationDialog(oClientInfo, lProductID, bShowAll, sInit, 0);
        }

        /// <summary>
        /// Convenience overload: lType 0, which shows the notification stock rather than the
        /// maximum stock.
        /// </summary>
        public static string gsWriteVariantStockNotificationDialog(ClientInfo oClientInfo, int lProductID, bool bShowAll, string sInit, int lDivisionNr)
        {
            return gsWriteVariantStockNotificationDialog(oClientInfo, lProductID, bShowAll, sInit, lDivisionNr, 0);
        }

        /// <summary>
        /// Writes the stock notification grid for lProductID and division lDivisionNr. lType 0
        /// shows values from gcGetVariantStockNotificationDiv; any other lType shows
        /// gcGetVariantStockNotificationMaxDiv. Layouts and the sInit filter follow the price
        /// dialog, but no layout type is passed back, and values use two decimals.
        /// </summary>
        public static string gsWriteVariantStockNotificationDialog(ClientInfo oClientInfo, int lProductID, bool bShowAll, string sInit, int lDivisionNr, int lType)
        {
            Recordset ors, orsD, orsDV;
            string sContent;
            string sFldName;
            int lOrder, lNr, lCount, lRowsDistribute;
            bool bFirst;
            string[] arrDim = null;
            string[] arrVal = null;
            string sValid;
            string[] arrValid, arrInnerValues;
            int lDec;
            string sCurrUnit;
            int i;
            string sADDClauseProd = "";
            string sADDClauseDims = "";

            // Reduces sInit to integer pairs before it is used in SQL and field ids.
            sInit = msNormalizeInit(sInit);

            // Variantenfilter in den Dialog?
            if (Extensions.bIsNotNullOrEmpty(sInit))
            {
                // Each fixed pair removes its dimension from both queries.
                arrInnerValues = StringFunctions.Split(sInit, "_");
                for (i = 0; i <= BasicFunctions.UBound(arrInnerValues); i++)
                {
                    arrValid = StringFunctions.Split(arrInnerValues[i], "-");
                    sADDClauseProd += " AND tdProductDimensions.DimensionID<>" + DataTypeFunctions.glCInt(arrValid[0]);
                    sADDClauseDims += " AND DimensionID<>" + DataTypeFunctions.glCInt(arrValid[0]);
                }
            }

            lOrder = 0;
            sContent = "";
            sValid = "";

            lDec = DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lDec == -1)
            {
                sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdProducts", "ProductID=" + lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                lDec = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" + Extensions.gs2Sql(sCurrUnit), 2, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            // Mandatory dimensions minus those fixed by sInit, with DimensionName for the selector
            // layout.
            ors = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductDimensions.*,DimensionName", "tdProductDimensions INNER JOIN tdDimensions ON tdProductDimensions.DimensionID=tdDimensions.DimensionID", "ProductID=" + lProductID + " AND Mandetory=-1" + sADDClauseProd, "", "tdProductDimensions.OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (ors.RecordCount > 0 && ors.RecordCount < 3)
            {
                lRowsDistribute = 1;
                // Überschrift und Rahmen
                sContent += "<DIV ID=divMatrix NAME=divMatrix style=\"width:100%;height:100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf();
                sContent += "<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf();
                sContent += "<TR valign=\"top\" ><TD>" + StringFunctions.vbCrLf();

                // Farben und tabelle Header
                sContent += "<TABLE class=\"dialogTable\" style=\"width:100%;\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf();
                while (!ors.EOF)
                {

                    //Ausgabe Spaltennamen
                    orsD = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue + sADDClauseDims, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // No unexpired value in the column dimension returns "".
                    if (orsD.EOF) return "";

                    // Divisor adds 2: 3 values give 100/5-1 = 19%.
                    lCount = 100 / (orsD.RecordCount + 2) - 1;

                    lOrder += 1;
                    if (lOrder == 2)
                    {
                        ors.MoveNext();
                        lRowsDistribute = 0;

                        if (ors.EOF)
                        {
                            arrDim = new string[2];
                            arrVal = new string[2];
                            arrDim[1] = "";
                            // A single remaining dimension gives one row labelled with the
                            // translated "Wert".
                            arrVal[1] = Dictionary.gsTranslate(oClientInfo, "Wert");
                            lRowsDistribute = 1;
                        }
                        else
                        {
                            orsDV = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionValues", "IsExpired=0 AND DimensionID=" + ors.get_Fields("DimensionID").lValue + sADDClauseDims, "", "OrderIndex,ValueDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            arrDim = new string[orsDV.RecordCount + 1];
                            arrVal = new string[orsDV.RecordCount + 1];
                            while (!orsDV.EOF)
                            {
                                lRowsDistribute += 1;
                                // Row keys carry sInit in front when it is set.
                                if (Extensions.bIsNullOrEmpty(sInit))
                                    arrDim[lRowsDistribute] = ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue;
                                else
                                    arrDim[lRowsDistribute] = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsDV.get_Fields("ValueID").lValue;
                                arrVal[lRowsDistribute] = WebUtility.HtmlEncode(orsDV.get_Fields("ValueDesc").sValue);
                                orsDV.MoveNext();
                            }
                        }
                        ors.MovePrevious();

                        // The "Alle" row is written with display:none when only one mandatory
                        // dimension remains, since ors.RecordCount counts the remaining
                        // dimensions.
                        if (bShowAll)
                        {
                            if (ors.RecordCount == 1)
                            {
                                sContent += "<TR style=\"display:none\">" + StringFunctions.vbCrLf();
                            }
                            else
                            {
                                sContent += "<TR>" + StringFunctions.vbCrLf();
                            }

                            sContent += "<TD  class=\"dlgField\" width=\"" + lCount + "%\">Alle(" + WebUtility.HtmlEncode(DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions", "DimensionID=" + orsD.get_Fields("DimensionID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData)) + ")</TD>" + StringFunctions.vbCrLf();
                            if (Extensions.bIsNotNullOrEmpty(sInit))
                                sFldName = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                            else
                                sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                            // The first "Alle" input calls mSetAllStockNotification with '0'. Each
                            // column input after it is named txtAll plus the column key and passes
                            // that key.
                            sContent += "<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty();mSetAllStockNotification('0');\" ID=txtAllStockNotification NAME=txtAllStockNotification></INPUT>" + StringFunctions.vbCrLf();
                            sContent += "</TD>" + StringFunctions.vbCrLf();
                            sContent += "<TD width=\"1%\"></TD>" + StringFunctions.vbCrLf();
                            while (!orsD.EOF)
                            {
                                if (Extensions.bIsNotNullOrEmpty(sInit))
                                    sFldName = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                else
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                sContent += "<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty();mSetAllStockNotification('" + sFldName + "');\" ID=txtAll" + sFldName + " NAME=txtAll" + sFldName + "></INPUT>" + StringFunctions.vbCrLf();
                                sContent += "</TD>" + StringFunctions.vbCrLf();
                                orsD.MoveNext();
                            }
                            orsD.MoveFirst();
                            sContent += "</TR>" + StringFunctions.vbCrLf();
                            sContent += "<TR>" + StringFunctions.vbCrLf();
                            sContent += "</TR>" + StringFunctions.vbCrLf();
                            sContent += "<TR>" + StringFunctions.vbCrLf();
                            sContent += "</TR>" + StringFunctions.vbCrLf();
                        }
                    }

                    // Werte für Daten ermitteln
                    for (lNr = 1; lNr <= lRowsDistribute; lNr++)
                    {


                        //Ausgabe Zeilennamen und Zeileneinträge
                        bFirst = true;
                        sContent += "<TR>" + StringFunctions.vbCrLf();
                        while (!orsD.EOF)
                        {
                            if (lOrder == 1)
                            {
                                // The header with bShowAll names the second dimension in its
                                // "Alle" cell when there is one, otherwise the first; ors is moved
                                // back either way.
                                if (bFirst)
                                {
                                    sContent += "<TD  class=\"dlgField\" width=\"" + lCount + "%\"></TD>" + StringFunctions.vbCrLf();
                                    if (bShowAll)
                                    {
                                        ors.MoveNext();
                                        if (ors.EOF)
                                        {
                                            ors.MovePrevious();
                                            sContent += "<TD  class=\"dlgField\" width=\"" + lCount + "%\">Alle(" + WebUtility.HtmlEncode(DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions", "DimensionID=" + orsD.get_Fields("DimensionID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData)) + ")</TD>" + StringFunctions.vbCrLf();
                                        }
                                        else
                                        {
                                            sContent += "<TD  class=\"dlgField\" width=\"" + lCount + "%\">Alle(" + WebUtility.HtmlEncode(DataMethods.gsGetDBValue(oClientInfo, "DimensionDesc", "tdDimensions", "DimensionID=" + ors.get_Fields("DimensionID").lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData)) + ")</TD>" + StringFunctions.vbCrLf();
                                            ors.MovePrevious();
                                        }
                                        sContent += "<TD></TD>" + StringFunctions.vbCrLf();
                                    }
                                    bFirst = false;
                                }
                                sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                sContent += "<TD  class=\"dlgField\" width=\"" + lCount + "%\"><DIV Align=\"center\">" + WebUtility.HtmlEncode(orsD.get_Fields("ValueDesc").sValue) + "</DIV>" + StringFunctions.vbCrLf();
                                sContent += "</TD>" + StringFunctions.vbCrLf();
                            }
                            else
                            {
                                if (bFirst)
                                {
                                    sContent += "<TD  class=\"dlgField\" width=\"" + lCount + "%\">" + StringFunctions.vbCrLf();
                                    sContent += "<DIV Align=\"center\">" + arrVal[lNr] + "</DIV>" + StringFunctions.vbCrLf();
                                    sContent += "</TD>" + StringFunctions.vbCrLf();
                                    bFirst = false;
                                    // With bShowAll each row gets a txtAll input keyed by its row
                                    // key, which passes that key to mSetAllStockNotification.
                                    if (bShowAll)
                                    {
                                        sFldName = arrDim[lNr];
                                        sContent += "<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty();mSetAllStockNotification('" + sFldName + "');\" ID=txtAll" + sFldName + " NAME=txtAll" + sFldName + " ></INPUT>" + StringFunctions.vbCrLf();
                                        sContent += "</TD>" + StringFunctions.vbCrLf();
                                        sContent += "<TD></TD>" + StringFunctions.vbCrLf();
                                    }
                                }
                                // Key of one cell, built the same way as in the price grid.
                                if (Extensions.bIsNullOrEmpty(arrDim[lNr]))
                                {
                                    if (Extensions.bIsNotNullOrEmpty(sInit))
                                        sFldName = sInit + "_" + ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                    else
                                        sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue;
                                }
                                else
                                    sFldName = ors.get_Fields("DimensionID").lValue + "-" + orsD.get_Fields("ValueID").lValue + "_" + arrDim[lNr];

                                // Check
                                int lVariantID = StockVariant.glGetVariantID(oClientInfo, lProductID, sFldName);
                                
                                // Inactive variants get an empty cell.
                                if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, lVariantID, new DateTime(0)) == false)
                                    sContent += "<TD  class=\"entryField\"></TD>";
                                else
                                {

                                    sContent += "<TD class=\"entryField\" ALIGN=\"center\" width=\"" + lCount + "%\"><INPUT style=\"text-align:right;width:100%\" TYPE=TEXT OnChange=\"SetDirty()\" ID=txt" + sFldName + " NAME=txt" + sFldName + " VALUE=";
                                    // lType 0 fills the input with the notification stock of the
                                    // division, other values with the maximum stock.
                                    if (lType == 0)
                                        sContent += DataTypeFunctions.gsFormatNumber(StockVariant.gcGetVariantStockNotificationDiv(oClientInfo, lProductID, lVariantID, lDivisionNr), 2);
                                    else
                                        sContent += DataTypeFunctions.gsFormatNumber(StockVariant.gcGetVariantStockNotificationMaxDiv(oClientInfo, lProductID, lVariantID, lDivisionNr), 2);
                                    sContent += "></INPUT>" + StringFunctions.vbCrLf();
                                    sContent += "</TD>" + StringFunctions.vbCrLf();
                                }
                            }
                            orsD.MoveNext();
                        }
                        sContent += "</TR>" + StringFunctions.vbCrLf();
                        orsD.MoveFirst();
                    }
                    if (lOrder > 1)
                    {
                        while (!ors.EOF) ors.MoveNext();
                    }
                }

                // Tabellen End-Kennungen
                sContent += "</TABLE>" + StringFunctions.vbCrLf();
                sContent += "</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>";
            }
            else
            {
                if (ors.RecordCount == 0) { return ""; }



                // With sInit set, the remaining active combinations are listed.
                if (ors.RecordCount == 1 || Extensions.bIsNotNullOrEmpty(sInit))
                {
                    ors.Close();

                    sContent += "<DIV ID=divMatrixNo Name=divMatrixNo style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf();
                    sContent += "<TABLE class=\"borderTable\" style=\"width:100%;height:100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf();
                    sContent += "<TR valign=\"top\">" + StringFunctions.vbCrLf();
                    sContent += "<TD>" + StringFunctions.vbCrLf();
                    sContent += "<TABLE class=\"dialogTable\" style=\"width:100%;height:100%\" CELLSPACING=1 CELLPADDING=1>" + StringFunctions.vbCrLf();

                    // Liste der Kombinationen
                    arrValid = StringFunctions.Split(StockVariant.gsGetVariantCombination(oClientInfo, lProductID, "", sADDClauseProd, sInit, true), ";");
                    // Two header columns: "Variante" and "Meldebestand".
                    sContent += "<TR>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"dlgField\" width=\"50%\"><DIV ID=divHeaderVariant NAME=divHeaderVariant>" + Dictionary.gsTranslate(oClientInfo, "Variante") + "</DIV></TD>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"dlgField\" width=\"40%\"><DIV ID=divHeaderStockNotification NAME=divHeaderStockNotification>" + Dictionary.gsTranslate(oClientInfo, "Meldebestand") + "</DIV></TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();


                    // The loop stops one index before UBound, skipping the element after the last
                    // ";".
                    for (lOrder = 0; lOrder <= BasicFunctions.UBound(arrValid) - 1; lOrder++)
                    {
                        // Inactive combinations get no row.
                        if (StockVariant.gbGetVariantStatus(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, arrValid[lOrder]), new DateTime(0)))
                        {
                            sContent += "<TR>" + StringFunctions.vbCrLf();
                            sContent += "<TD class=\"entryField\" width=\"50%\"><DIV ID=div" + arrValid[lOrder] + " NAME=div" + arrValid[lOrder] + ">" + StockVariant.gsGetVariantDescCombination(oClientInfo, arrValid[lOrder]) + "</DIV></TD>" + StringFunctions.vbCrLf();
                            string cStockNotification;
                            if (lType == 0)
                                cStockNotification = DataTypeFunctions.gsFormatNumber(StockVariant.gcGetVariantStockNotificationDiv(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, arrValid[lOrder]), lDivisionNr), 2);
                            else
                                cStockNotification = DataTypeFunctions.gsFormatNumber(StockVariant.gcGetVariantStockNotificationMaxDiv(oClientInfo, lProductID, StockVariant.glGetVariantID(oClientInfo, lProductID, arrValid[lOrder]), lDivisionNr), 2);
                            // The input is named txt plus the combination key, and lType picks the
                            // value as in the grid.
                            sContent += "<TD class=\"entryField\" width=\"40%\"><INPUT TYPE=TEXT style=\"text-align:right;width:100%\" ID=txt" + arrValid[lOrder] + " NAME=txt" + arrValid[lOrder] + " OnChange=\"SetDirty()\" VALUE=" + cStockNotification + "></INPUT></TD>" + StringFunctions.vbCrLf();
                            sContent += "</TD>" + StringFunctions.vbCrLf();
                            sContent += "</TR>" + StringFunctions.vbCrLf();
                        }
                    }

                    sContent += "</TABLE>" + StringFunctions.vbCrLf();
                    sContent += "</TD>" + StringFunctions.vbCrLf() + "</TR>" + StringFunctions.vbCrLf() + "</TABLE>" + StringFunctions.vbCrLf() + "</DIV>";
                }
                else
                {
                    // Selector layout with one "<Alle Werte>" combo per dimension, a hint, the
                    // cmdShow button and an empty divDetail.
                    sContent += "<TABLE class=\"borderTable\" style=\"width:100%;height=100%\" CELLSPACING=\"0\" CELLPADDING=\"0\">" + StringFunctions.vbCrLf();
                    while (!ors.EOF)
                    {
                        sContent += "<TR>" + StringFunctions.vbCrLf();
                        sContent += "<TD class=\"entryField\" width=\"10%\">";
                        sContent += WebUtility.HtmlEncode(ors.get_Item("DimensionName").sValue);
                        sContent += "</TD>" + StringFunctions.vbCrLf();

                        sContent += "<TD class=\"entryField\" width=\"90%\">" + StringFunctions.vbCrLf();

                        sContent += AspCombo.gsWriteDataCombo(oClientInfo, "dim" + ors.get_Item("DimensionID").lValue, "DimensionValues", "style=\"width:100%;\"", ors.get_Item("DimensionID").sValue, "", true, Dictionary.gsTranslate(oClientInfo, "<Alle Werte>"));
                        sContent += "</TD>" + StringFunctions.vbCrLf();
                        sContent += "</TR>" + StringFunctions.vbCrLf();
                        ors.MoveNext();
                    }

                    sContent += "<TR>" + StringFunctions.vbCrLf();
                    sContent += "<TD align=\"Center\" colspan=2>" + StringFunctions.vbCrLf();
                    sContent += "&nbsp";
                    sContent += "</TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();

                    sContent += "<TR>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"entryField\" align=\"Center\" colspan=2>" + StringFunctions.vbCrLf();
                    sContent += Dictionary.gsTranslate(oClientInfo, "Wählen Sie hier bei mindestens einer Dimension einen Wert und bestätigen Sie dann mit Anzeigen.");
                    sContent += "</TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();

                    sContent += "<TR>" + StringFunctions.vbCrLf();
                    sContent += "<TD class=\"entryField\" align=\"Center\" colspan=2>" + StringFunctions.vbCrLf();
                    sContent += "<BUTTON ID=cmdShow NAME=cmdShow OnClick=\"mShow();return false;\">";
                    sContent += Dictionary.gsTranslate(oClientInfo, "Anzeigen");
                    sContent += "</BUTTON>" + StringFunctions.vbCrLf();
                    sContent += "</TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();

                    sContent += "<TR>" + StringFunctions.vbCrLf();
                    sContent += "<TD align=\"Center\" colspan=2>" + StringFunctions.vbCrLf();
                    sContent += "&nbsp";
                    sContent += "</TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();

                    sContent += "<TR align=top height=\"100%\">" + StringFunctions.vbCrLf();
                    sContent += "<TD  align=top colspan=2>";

                    sContent += "<DIV align=top ID=divDetail Name=divDetail style=\"WIDTH:100%;HEIGHT=100%;overflow-x:auto;overflow-y:auto\">" + StringFunctions.vbCrLf();
                    sContent += "</DIV>";
                    //divDetail
                    sContent += "</TD>" + StringFunctions.vbCrLf();
                    sContent += "</TR>" + StringFunctions.vbCrLf();

                    sContent += "</TABLE>";
                }
            }
            // Returns the built markup, or "" from the early exits.
            return sContent;
        }

        #region Funktionen

        /// <summary>
        /// Finds the quantity stored for a variant in Configs XML of the shape gsStockDialog2XML
        /// writes. Example:
        /// &lt;Variant&gt;&lt;Quantity&gt;5&lt;/Quantity&gt;&lt;VariantID&gt;12&lt;/VariantID&gt;&lt;/Variant&gt;
        /// with key "12" gives 5. An unknown key gives 0.
        /// </summary>
        private static decimal mcGetXMLValue(XmlNode oXmlNode, string sKeyValue)
        {
            decimal returnValue;
            returnValue = 0;
            // Key "0" is what an unmatched variant ID becomes, so it gets 0 without a search.
            if (sKeyValue == "0")
            {
                return 0;
            }

            // "//Variant" is absolute, so every Variant element in the whole document is searched,
            // not only those below oXmlNode.
            foreach (XmlNode oSubNode in oXmlNode.selectNodes("//Variant"))
            {
                foreach (XmlNode oSubNode2 in oSubNode.childNodes())
                {
                    // The last Quantity seen is remembered and returned when the following
                    // VariantID matches. Quantity must therefore come before VariantID inside each
                    // Variant.
                    if (oSubNode2.nodeName == "Quantity") returnValue = DataTypeFunctions.gcCCur(oSubNode2.text);
                    if (oSubNode2.nodeName == "VariantID")
                    {
                        if (oSubNode2.text == sKeyValue)
                        {
                            return returnValue;
                        }
                    }
                }
            }
            // No Variant matched the key.
            return 0;
        }

        /// <summary>
        /// Rebuilds sInit from integers only: each "_"-separated part is split on "-" and both
        /// sides go through glCInt. For example, "03-007_5-2" becomes "3-7_5-2"; a part with more
        /// than two pieces keeps only the first two.
        /// </summary>
        private static string msNormalizeInit(string sInit)
        {
            // Null or empty input is returned as is, so callers keep their empty checks.
            if (Extensions.bIsNullOrEmpty(sInit)) return sInit;
            string[] arrParts = StringFunctions.Split(sInit, "_");
            for (int i = 0; i <= BasicFunctions.UBound(arrParts); i++)
            {
                string[] arrPair = StringFunctions.Split(arrParts[i], "-");
                // The dimension number is always kept; the value follows only when the part has a
                // "-".
                arrParts[i] = DataTypeFunctions.glCInt(arrPair[0]).ToString();
                if (BasicFunctions.UBound(arrPair) >= 1) arrParts[i] += "-" + DataTypeFunctions.glCInt(arrPair[1]);
            }
            // Parts are joined with "_" again, in their original order.
            return string.Join("_", arrParts);
        }

        #endregion
    }
}
