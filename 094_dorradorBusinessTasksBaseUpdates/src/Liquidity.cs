/*
 * Saves a liquidity schema in tdLiquiditySchema from the form's XML and, for a copy, duplicates
 * its positions and manual values. With a record ID, the update path builds a SET expression from
 * the TableLiquiditySchema.xml definition, stamps ChangeDate and ChangeUser, and updates by
 * SchemaID. Without one, the insert path adds CreationDate and CreationUser when they are missing,
 * draws a new SchemaID and inserts. A successful insert returns the new ID in sNewRecordID and
 * requests a reload before the copy steps run.
 */
using System;
using System.ComponentModel;

using Sys = dorrador.Sys;
using BusinessTasks = dorrador.BusinessTasks;

namespace dorrador.BusinessTasks.Base.Updates.Accounting
{    
    /// <summary>
    /// Implements the basic logic for the liquidity module
    /// </summary>
    public class Liquidity : BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {            
            string recordID = oUpdate.sRecordID;
            string sErrorText = string.Empty;
            string sExpression = string.Empty;
                       
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(recordID))
            {
                // A build failure is wrapped with the tdLiquiditySchema message by
                // gsGetUpdateErrorMessage, added as an error, and ends the save.
                if (!dorrador.Sys.Main.TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/Base/Accounting/Liquidity/TableLiquiditySchema.xml", ref sExpression, ref sErrorText,true,-1))
                {
                    sErrorText = BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdLiquiditySchema", sErrorText);
                    oClientInfo.oErrors.bAdd(0, sErrorText, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                // With no changed column, the expression stays empty, nothing is stamped or
                // updated, and true is returned.
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sExpression))
                {
                    sExpression = sExpression + ", ChangeDate=" + Sys.Data.DataTools.gsDateTime2Sql(System.DateTime.Now);
                    sExpression = sExpression + ", ChangeUser=" + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                }
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sExpression))
                {
                    // The update must touch exactly one row; any other count returns false without
                    // an error entry here.
                    if (Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdLiquiditySchema", sExpression, "SchemaID=" + Sys.Tools.DataTypeFunctions.glCInt(recordID)) == 1) oUpdate.bReload = true; else return false;
                }
            }
            else
            {
                string sInto = string.Empty, sValues = string.Empty;
                if (!dorrador.Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/Base/Accounting/Liquidity/TableLiquiditySchema.xml", ref sInto, ref sValues,ref sErrorText,true,-1))
                {
                    sErrorText = BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdLiquiditySchema", sErrorText);
                    oClientInfo.oErrors.bAdd(0, sErrorText, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sInto))
                {
                    // The creation stamps are appended only when the table definition did not
                    // already list them, so no column appears twice.
                    if (Sys.Tools.StringFunctions.InStr(1, sInto, "CreationDate", true)==0)
                    {
                        sInto += ",CreationDate"; sValues = sValues + "," + Sys.Data.DataTools.gsDateTime2Sql(DateTime.Now);
                    }
                    if (dorrador.Sys.Tools.StringFunctions.InStr(1, sInto, "CreationUser", true) == 0)
                    {
                        sInto += ",CreationUser"; sValues = sValues + "," + Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    }
                }
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sInto))
                {
                    // The new SchemaID is taken from the generator only once there are columns to
                    // insert.
                    int recordId = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdLiquiditySchema");
                    sExpression = "INSERT INTO tdLiquiditySchema(SchemaID," + sInto + ")VALUES (" + recordId + "," + sValues + ")";
                    if (Sys.Data.DataMethods2.glDBExecute(oClientInfo, sExpression) == 1)
                    {
                        oUpdate.sNewRecordID = recordId.ToString();

                        oUpdate.bReload = true;

                        // The source ID is passed on as converted, even when it is 0. Positions
                        // are copied first, and manual values only when at least one position row
                        // was inserted; neither result changes the return value.
                        if (oUpdate.sCopySourceID != null)
                        {
                            int lSourceTemplateID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                            if (this.mbCopyLiquiditySchemaPos(oClientInfo, recordId, lSourceTemplateID))
                                this.mbCopyLiquidityManualValues(oClientInfo, recordId, lSourceTemplateID);
                        }
                    }
                    else return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Copies every position of the source schema in one INSERT ... SELECT that keeps the
        /// source PosID and all layout columns and changes only SchemaID; source 3 and new 9 copy
        /// each row with SchemaID=3 as SchemaID=9. The manual values also keep their PosID, so they
        /// refer to the same PosID under the new schema. Returns true only when at least one row
        /// was inserted, so a schema without positions yields false.
        /// </summary>
        private bool mbCopyLiquiditySchemaPos(dorrador.Sys.Data.ClientInfo oClientInfo, int lNewSchemaID, int lSourceSchemaID)
        {         
            dorrador.Sys.Tools.FastString osSQL = new Sys.Tools.FastString();
              osSQL.bAppend("INSERT INTO tdLiquiditySchemaPos");
              osSQL.bAppend(" (PosID,MethodID,PaymentCondition,SchemaID,PosTypeID,CalcFormula,PosIndex,PosDescription,PosValue,ChangeSign,ShowPosNumber,Bold,Italic,Underline,BottomLine,TopLine,ShowPos,Color,ColorNegativeValues)");
              osSQL.bAppend(" SELECT PosID,MethodID,PaymentCondition,");
              osSQL.bAppend(lNewSchemaID);
              osSQL.bAppend(",PosTypeID,CalcFormula,PosIndex,PosDescription,PosValue,ChangeSign,ShowPosNumber,Bold,Italic,Underline,BottomLine,TopLine,ShowPos,Color,ColorNegativeValues");
              osSQL.bAppend(" FROM tdLiquiditySchemaPos p WHERE p.SchemaID=");
              osSQL.bAppend(lSourceSchemaID);

            return Sys.Data.DataMethods2.glDBExecute(oClientInfo, osSQL.sString)>0;
        }

        /// <summary>
        /// Copies all manual values of the source schema under the new SchemaID, keeping PosID,
        /// Value, Date and Description, and returns true when any row was inserted.
        /// </summary>
        private bool mbCopyLiquidityManualValues(dorrador.Sys.Data.ClientInfo oClientInfo, int lNewSchemaID, int lSourceSchemaID)
        {
            dorrador.Sys.Tools.FastString osSQL = new Sys.Tools.FastString();
                osSQL.bAppend("INSERT INTO tdLiquidityManualValues (SchemaID,PosID,Value,Date,Description) SELECT ");
                osSQL.bAppend(lNewSchemaID);
                osSQL.bAppend(",PosID,Value,Date,Description FROM tdLiquidityManualValues mv WHERE mv.SchemaID=");
                osSQL.bAppend(lSourceSchemaID);
            
            return Sys.Data.DataMethods2.glDBExecute(oClientInfo, osSQL.sString) > 0;
        }
    }
}
