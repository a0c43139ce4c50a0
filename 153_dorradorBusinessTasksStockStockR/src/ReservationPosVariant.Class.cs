using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockReservation
{
  /// <summary>
  /// The class represents the reserved quantity of a main variant within a reservation position
  /// </summary>
  public class ReservationPosVariant
  {
    private DynamicObject moMember;
    /// <summary>
    /// DynamicData of the specific reservation position variant
    /// </summary>
    public DynamicObject oMember {get{if (moMember==null) moMember = new DynamicObject();return moMember;} }
    /// <summary>
    /// calculates the total quantity removed for a reservation, with given mainvariant
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal get_cQuantityRemoved(ClientInfo oClientInfo){
      return cQuantityRemoved(oClientInfo);
    }
    /// <summary>
    /// calculates the total quantity removed for a reservation, with given mainvariant
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal cQuantityRemoved(ClientInfo oClientInfo){
      int lPosID=oMember.get_lProp("ReservationPosID",0);
      // Without a main variant only rows whose variant has no main variant are counted.
      string sVariantClause="ISNULL(tdProductVariants.MainVariantID,0)=0";
      int lMainVariantID=oMember.get_lProp("MainVariantID",0);
      if (lMainVariantID!=0){
        // With a main variant, rows of its subvariants and rows of the main variant itself both
        // count.
        sVariantClause="(tdProductVariants.MainVariantID="+lMainVariantID.ToString()+" OR tdStockReservationAssignStocks.VariantID="+lMainVariantID.ToString()+")";
      }
      return DataMethods.gcGetDBValue(oClientInfo,"sum(tdStockReservationAssignStocks.QuantityRemoved)",
        "tdStockReservationPosAssignments LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID left join " +
        " tdProductVariants on tdProductVariants.VariantID = tdStockReservationAssignStocks.VariantID",
        "ReservationPosID="+oMember.get_lProp("ReservationPosID",0).ToString()+
        " AND "+sVariantClause,0,PublicEnums.wfEnumDataSources.wfDataSourceData);
    }
    /// <summary>
    /// Calculates the total quantity of variants assigned to the reservation position
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal get_cQuantityAssigned(ClientInfo oClientInfo){
      return cQuantityAssigned(oClientInfo);
    }
    /// <summary>
    /// Calculates the total quantity of variants assigned to the reservation position
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal cQuantityAssigned(ClientInfo oClientInfo){
      int lPosID=oMember.get_lProp("ReservationPosID",0);
      string sVariantClause="ISNULL(tdProductVariants.MainVariantID,0)=0";
      int lMainVariantID=oMember.get_lProp("MainVariantID",0);
      if (lMainVariantID!=0){
        sVariantClause="(tdProductVariants.MainVariantID="+lMainVariantID.ToString()+" OR tdStockReservationAssignStocks.VariantID="+lMainVariantID.ToString()+")";
      }
      return DataMethods.gcGetDBValue(oClientInfo,"sum(tdStockReservationAssignStocks.BaseQuantity)",
        "tdStockReservationPosAssignments LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID left join " +
        " tdProductVariants on tdProductVariants.VariantID = tdStockReservationAssignStocks.VariantID",
        "ReservationPosID="+oMember.get_lProp("ReservationPosID",0).ToString()+
        " AND "+sVariantClause,decimal.Zero,PublicEnums.wfEnumDataSources.wfDataSourceData);
    }
    /// <summary>
    /// Calculates the total quantity of variants assigned and not removed to the reservation position
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal get_cQuantityAssignedAndNotRemoved(ClientInfo oClientInfo){
      return cQuantityAssignedAndNotRemoved(oClientInfo);
    }
    /// <summary>
    /// Calculates the total quantity of variants assigned and not removed to the reservation position
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal cQuantityAssignedAndNotRemoved(ClientInfo oClientInfo){
      int lPosID=oMember.get_lProp("ReservationPosID",0);
      string sVariantClause="ISNULL(tdProductVariants.MainVariantID,0)=0";
      int lMainVariantID=oMember.get_lProp("MainVariantID",0);
      if (lMainVariantID!=0){
        sVariantClause="(tdProductVariants.MainVariantID="+lMainVariantID.ToString()+" OR tdStockReservationAssignStocks.VariantID="+lMainVariantID.ToString()+")";
      }
      // Assigned minus removed, for example 10 assigned and 3 removed gives 7.
      return DataMethods.gcGetDBValue(oClientInfo,"sum(tdStockReservationAssignStocks.BaseQuantity) - sum(tdStockReservationAssignStocks.QuantityRemoved)",
        "tdStockReservationPosAssignments LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID left join " +
        " tdProductVariants on tdProductVariants.VariantID = tdStockReservationAssignStocks.VariantID",
        "ReservationPosID="+oMember.get_lProp("ReservationPosID",0).ToString()+
        " AND "+sVariantClause,decimal.Zero,PublicEnums.wfEnumDataSources.wfDataSourceData);
    }
    /// <summary>
    /// calculates the total quantity assigned and not removed for a reservation, with given variant
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal get_cQuantityAssignedAndNotRemoved(ClientInfo oClientInfo,int lVariantID){
      return cQuantityAssignedAndNotRemoved(oClientInfo,lVariantID);
    }
    /// <summary>
    /// calculates the total quantity assigned and not removed for a reservation, with given variant
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>quantity</returns>
    public decimal cQuantityAssignedAndNotRemoved(ClientInfo oClientInfo,int lVariantID){
      int lPosID=oMember.get_lProp("ReservationPosID",0);
      // Unlike the overload above, this matches only the exact variant, not its subvariants.
      return DataMethods.gcGetDBValue(oClientInfo,"sum(tdStockReservationAssignStocks.BaseQuantity) - sum(tdStockReservationAssignStocks.QuantityRemoved)",
        "tdStockReservationPosAssignments LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID left join " +
        " tdProductVariants on tdProductVariants.VariantID = tdStockReservationAssignStocks.VariantID",
        "ReservationPosID="+oMember.get_lProp("ReservationPosID",0).ToString()+
        " AND tdStockReservationAssignStocks.VariantID="+lVariantID.ToString(),
        decimal.Zero,PublicEnums.wfEnumDataSources.wfDataSourceData);
    }
    /// <summary>
    /// Load data
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <param name="rs">record set, at least fields from tdStockReservationPositionVariants</param>
    /// <returns>true on succcess, else false</returns>
    public bool bLoad(ClientInfo oClientInfo, Recordset rs)
    {
      if (rs.EOF)
        return false;
      DynamicObjectTools.gbInit(oMember,rs);
      return true;
    }
    /// <summary>
    /// Load detail data by SQL stament
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <param name="lReservationPosID">Unique ID</param>
    /// <returns>true on succcess, else false</returns>
    public bool bLoad(ClientInfo oClientInfo, int lReservationPosID,int lMainVariantID)
    {
      if (lReservationPosID==0)
        return false;
      Recordset rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPositionVariants","ReservationPosID="+ lReservationPosID.ToString()
        +" AND MainVariantID="+lMainVariantID.ToString(),"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (rs.EOF){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Lesen der Variante:") + lReservationPosID.ToString());
        return false;
      }
      DynamicObjectTools.gbInit(oMember,rs);
      return true;
    }
    /// <summary>
    /// save the changes to disk
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>true on success, else false</returns>
    public bool bSave(ClientInfo oClientInfo)
    {
      Recordset rs;
      string sWhere="";
      string sSql="";
      if (oMember.get_lProp("ReservationPosID",0)==0){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Keine gültige ReservationPosID angegeben."));
        return false;
      }

      sWhere=DataTools.gsClauseAnd(sWhere,"ReservationPosID=" + oMember.get_lProp("ReservationPosID",0).ToString());
      sWhere=DataTools.gsClauseAnd(sWhere,"MainVariantID=" +oMember.get_lProp("MainVariantID",0).ToString());
      // A zero quantity deletes the variant row instead of storing it, so stored rows always have
      // a nonzero quantity.
      if (oMember.get_cProp("BaseQuantity",0)!=0){
        rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPositionVariants",sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
        // A missing row is inserted instead of updated; bInsert's result is not passed on.
        if (rs.EOF){
          bInsert(oClientInfo);
          return true;
        }
        DynamicObjectTools.gbBuildUpdateExpression(oClientInfo,oMember,rs,"",ref sSql);
        if(sSql.bIsNullOrEmpty())
          return true;
        DataMethods2.glDBUpdate(oClientInfo,"tdStockReservationPositionVariants",sSql,sWhere);
      } else
        DataMethods2.glDBDelete(oClientInfo,"tdStockReservationPositionVariants",sWhere);
      return true;
    }
    /// <summary>
    /// insert a new entry into the database
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>true on success, else false</returns>
    public bool bInsert(ClientInfo oClientInfo)
    {
      Recordset rs;
      string sTable="";
      string sValues="";
      if (oMember.get_lProp("ReservationPosID",0)==0){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Keine gültige ReservationPosID angegeben."));
        return false;
      }

      // A zero quantity is treated as success with nothing written, matching bSave's rule.
      if (oMember.get_cProp("BaseQuantity",0)==0)
        return true;
      rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPositionVariants","1=2","","",PublicEnums.wfEnumDataSources.wfDataSourceData);
      DynamicObjectTools.gbBuildInsertExpression(oClientInfo,oMember,rs,"",ref sTable,ref sValues);
      string sSql="INSERT INTO tdStockReservationPositionVariants(" + sTable + ") VALUES(" + sValues + ")";
      DataMethods2.glDBExecute(oClientInfo,sSql);
      return true;
    }
    /// <summary>
    /// deletes an assignment from the db
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>true on success, else false</returns>
    public bool bDelete(ClientInfo oClientInfo)
    {
      string sWhere="";
      Recordset rs;
      int lReservationPosID=oMember.get_lProp("ReservationPosID",0);
      int lMainVariantID=oMember.get_lProp("MainVariantID",0);
      if (lReservationPosID==0) {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Keine gültige ReservationPosID angegeben."));
        return false;
      } else if (lMainVariantID==0) {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Keine gültige MainVariantID angegeben."));
        return false;
      } else if  (this.cQuantityRemoved(oClientInfo)>decimal.Zero){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Diese Variante wurde schon geliefert."));
        return false;
      } else {
        rs=DataMethods.grsGetDBRecordset(oClientInfo,"tdStockReservationPosAssignments.*","tdStockReservationPosAssignments INNER JOIN " +
          "tdProductVariants ON tdStockReservationPosAssignments.VariantID = tdProductVariants.VariantID"
          ,"ReservationPosID=" + lReservationPosID.ToString() +" AND MainVariantID="+lMainVariantID.ToString(),"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
        // Each assignment is deleted through its own class so stock and identity rows go with it;
        // the first failure stops the loop and leaves the variant row in place.
        while(!rs.EOF){
          ReservationAssignments oReservationAssignments=new ReservationAssignments();
          if (!oReservationAssignments.bLoad(oClientInfo,rs))
            return false;
          if (!oReservationAssignments.bDelete(oClientInfo))
            return false;
          rs.MoveNext();
        }
        sWhere=DataTools.gsClauseAnd(sWhere,"ReservationPosID=" + lReservationPosID.ToString());
        sWhere=DataTools.gsClauseAnd(sWhere,"MainVariantID=" +oMember.get_lProp("MainVariantID",0).ToString());
        DataMethods2.glDBDelete(oClientInfo,"tdStockReservationPositionVariants",sWhere);
        return true;
      }
    }

  }
}
