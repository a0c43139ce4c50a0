/*
 * Wraps one row of tdStockReservationPosAssignments in a lazily created DynamicObject and loads it
 * from a recordset, by its ID, or by position and variant, then writes it back by insert, update
 * or delete. After each successful load, mbSetIdents rebuilds the "IdentGroups" property as a
 * semicolon list of IdentGroupID values from tdStockReservationPosAssignIdents. bSave and bInsert
 * read that list back and add link rows for the groups they accept. bDelete removes the stock
 * rows, the assignment and its links, then has the owning ReservationPosition recompute its
 * planned quantity. Failures are reported through oClientInfo.oErrors and a false return.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockReservation
{
  /// <summary>
  /// The class represents a single assignment or partial delivery of the reservation of a product assignment
  /// </summary>
  public class ReservationAssignments
  {
    /// <summary>
    /// Backing field for oMember, created on first access so oMember is never null.
    /// </summary>
    private DynamicObject moMember;
    /// <summary>
    /// DynamicData of the specific reservation assignment
    /// </summary>
    public DynamicObject oMember {get{if (moMember==null) moMember = new DynamicObject();return moMember;} }
    /// <summary>
    /// Load asignment data
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <param name="rs">record set, at least fields from tdStockReservationPosAssignments</param>
    /// <returns>true on succcess, else false</returns>
    public bool bLoad(ClientInfo oClientInfo, Recordset rs)
    {
      // An empty recordset returns false without adding an error and leaves oMember untouched.
      if (rs.EOF)
        return false;
      // gbInit must run before mbSetIdents, because mbSetIdents reads ReservationPosAssignID from
      // oMember and fails when it is 0.
      DynamicObjectTools.gbInit(oMember,rs);
      mbSetIdents(oClientInfo);
      return true;
    }
    /// <summary>
    /// Load detail data for a specific assignment by SQL stament
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <param name="lReservationPosAssignID">Unique ID</param>
    /// <returns>true on succcess, else false</returns>
    public bool bLoad(ClientInfo oClientInfo, int lReservationPosAssignID)
    {
      // An ID of 0 means nothing to load and returns false silently; only a missing row further
      // down adds an error entry.
      if (lReservationPosAssignID==0)
        return false;
      Recordset rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPosAssignments","ReservationPosAssignID="+ lReservationPosAssignID.ToString(),
        "","",PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (rs.EOF){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Lesen der Zuordnung:") + lReservationPosAssignID.ToString());
        return false;
      }
      DynamicObjectTools.gbInit(oMember,rs);
      mbSetIdents(oClientInfo);
      return true;
    }
    /// <summary>
    /// Load detail data for a specific assignment by reservation and variant
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <param name="lReservationPosID">reservation position ID</param>
    /// <param name="lVariantID">variant ID</param>
    /// <returns>true on succcess, else false</returns>
    public bool bLoad(ClientInfo oClientInfo, int lReservationPosID, int lVariantID)
    {
      // Only the position ID is checked; a VariantID of 0 is passed into the query as
      // "VariantID=0".
      if (lReservationPosID==0)
        return false;
      Recordset rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPosAssignments","ReservationPosID="+ lReservationPosID.ToString() +
        " AND VariantID="+lVariantID.ToString(),"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
      // No error is added here, so callers can use a false result as a plain "no assignment for
      // this variant" answer.
      if (rs.EOF)
        return false;
      DynamicObjectTools.gbInit(oMember,rs);
      mbSetIdents(oClientInfo);
      return true;
    }
    /// <summary>
    /// save the changes to disk or db
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>true on success, else false</returns>
    public bool bSave(ClientInfo oClientInfo)
    {
      Recordset rs;
      string sWhere;
      string sSql="";
      string sIdentGroups;
      string[] asIdents;
      int lReservationAssignID;
      int lIdent;
      int lProductID;
      int liIdentCount=0;
      // Both the ident link rows and the final UPDATE are keyed by this ID, so an unsaved
      // assignment (ID 0) is rejected.
      lReservationAssignID=oMember.get_lProp("ReservationPosAssignID",0);
      if (lReservationAssignID==0){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Keine gültige ReservationPosAssignID angegeben."));
        return false;
      }


      // When IdentGroups is empty, links and BaseQuantity are left as they are and only the row
      // update below runs.
      sIdentGroups=oMember.get_sProp("IdentGroups","");
      if (sIdentGroups.bIsNotNullOrEmpty()){
        // ProductID comes from the owning position and defaults to 0 if that position row is not
        // found.
        lProductID=DataMethods.glGetDBValue(oClientInfo,"ProductID","tdStockReservationPositions",
          "ReservationPosID="+oMember.get_lProp("ReservationPosID",0).ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
        asIdents=StringFunctions.Split(sIdentGroups,";");
        foreach (string sIdentGroup in asIdents){
          // A group is skipped when any link row for it, this assignment's own included, joins to
          // a row with IsCompleted = 0 and the same ProductID.
          if (!DataMethods.gbDBExists(oClientInfo,"tdStockReservationPosAssignIdents.ReservationPosAssignID","tdStockReservationPosAssignIdents " +
            "inner join tdStockReservationPosAssignments on tdStockReservationPosAssignIdents.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID " +
            "inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID",
            "IsCompleted = 0 AND IdentGroupID="+DataTypeFunctions.glCInt(sIdentGroup).ToString() +" AND ProductID="+lProductID.ToString(),PublicEnums.wfEnumDataSources.wfDataSourceData)){
            // Second check: a link for this exact assignment and group is never inserted twice.
            sWhere = "ReservationPosAssignID=" + lReservationAssignID.ToString() + " AND IdentGroupID=" + DataTypeFunctions.glCInt(sIdentGroup);
            if (!DataMethods.gbDBExists(oClientInfo,"IdentGroupID","tdStockReservationPosAssignIdents",sWhere,PublicEnums.wfEnumDataSources.wfDataSourceData)){
              sSql="INSERT INTO tdStockReservationPosAssignIdents (ReservationPosAssignID,IdentGroupID) VALUES($1$,$2$)";
              // The placeholders are replaced with integer values, so the text of sIdentGroup
              // never reaches the SQL itself.
              sSql=StringFunctions.Replace(sSql,"$1$",lReservationAssignID,true);
              sSql=StringFunctions.Replace(sSql,"$2$",DataTypeFunctions.glCInt(sIdentGroup),true);
              DataMethods2.glDBExecute(oClientInfo,sSql);
            }
            liIdentCount++;
          }
        }
        // BaseQuantity becomes the count of all link rows of this assignment, old and new.
        // Example: two existing links plus one newly inserted group give 3.
        liIdentCount=DataMethods.glGetDBCount(oClientInfo,"tdStockReservationPosAssignIdents","ReservationPosAssignID=" +  lReservationAssignID.ToString(),"*",PublicEnums.wfEnumDataSources.wfDataSourceData);
        // Reloading from the database drops groups that were skipped. Example: list "5;7" where
        // only 5 gets linked becomes "5".
        mbSetIdents(oClientInfo);
        oMember.set_Prop("BaseQuantity",liIdentCount);
      }

      // The current database row is read so gbBuildUpdateExpression can build the SET text against
      // its columns; a missing row fails the save.
      sWhere="ReservationPosAssignID=" + oMember.get_lProp("ReservationPosAssignID",0).ToString();
      rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPosAssignments",sWhere,"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (rs.EOF){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Aktualisieren der Reservierungsposition:") + oMember.get_lProp("ReservationPosID",0).ToString());
        return false;
      }
      sSql="";
      DynamicObjectTools.gbBuildUpdateExpression(oClientInfo,oMember,rs,"",ref sSql);
      // An empty expression means there is nothing to write, which still counts as success.
      if(sSql.bIsNullOrEmpty())
        return true;
      DataMethods2.glDBUpdate(oClientInfo,"tdStockReservationPosAssignments",sSql,sWhere);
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
      try {
        // A new assignment must not have an ID yet; the ID is assigned below.
        if (oMember.get_lProp("ReservationPosAssignID",0)!=0){
          oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Einfügen: ReservationPosAssignID bereits vergeben."));
          return false;
        }
        // The assignment has to belong to a reservation position.
        if (oMember.get_lProp("ReservationPosID",0)==0){
          oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Einfügen: ReservationID nicht vergeben."));
          return false;
        }
        string sSql,sIdentGroups;
        string [] asIdents;
        // The new ID is written back into oMember so later bSave, bChange or bDelete calls on this
        // object address the inserted row.
        int lReservationAssignID=RecordID.glGetNextRecordID(oClientInfo,"tdStockReservationPosAssignments");
        oMember.set_Prop("ReservationPosAssignID",lReservationAssignID);
        // "1=2" returns no rows, only the column layout that gbBuildInsertExpression needs.
        rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPosAssignments","1=2","","",PublicEnums.wfEnumDataSources.wfDataSourceData);
        DynamicObjectTools.gbBuildInsertExpression(oClientInfo,oMember,rs,"",ref sTable,ref sValues);
        sSql="INSERT INTO tdStockReservationPosAssignments(" + sTable + ") VALUES(" + sValues + ")";
        DataMethods2.glDBExecute(oClientInfo,sSql);
        // Links are added after the assignment row exists. Unlike bSave, there is no
        // per-assignment duplicate check, and BaseQuantity and IdentGroups are not recomputed.
        sIdentGroups=oMember.get_sProp("IdentGroups","");
        if (sIdentGroups.bIsNotNullOrEmpty()){
          int lProductID=DataMethods.glGetDBValue(oClientInfo,"ProductID","tdStockReservationPositions",
            "ReservationPosID="+oMember.get_lProp("ReservationPosID",0).ToString(),0,PublicEnums.wfEnumDataSources.wfDataSourceData);
          asIdents=StringFunctions.Split(sIdentGroups,";");
          foreach (string sIdentGroup in asIdents){
            if (!DataMethods.gbDBExists(oClientInfo,"tdStockReservationPosAssignIdents.ReservationPosAssignID","tdStockReservationPosAssignIdents " +
              "inner join tdStockReservationPosAssignments on tdStockReservationPosAssignIdents.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID " +
              "inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID",
              "IsCompleted = 0 AND IdentGroupID="+DataTypeFunctions.glCInt(sIdentGroup).ToString() +" AND ProductID="+lProductID.ToString(),PublicEnums.wfEnumDataSources.wfDataSourceData)){
              sSql="INSERT INTO tdStockReservationPosAssignIdents (ReservationPosAssignID,IdentGroupID) VALUES($1$,$2$)";
              sSql=StringFunctions.Replace(sSql,"$1$",lReservationAssignID,true);
              sSql=StringFunctions.Replace(sSql,"$2$",DataTypeFunctions.glCInt(sIdentGroup),true);
              DataMethods2.glDBExecute(oClientInfo,sSql);
            }
          }
        }
      }
      catch (Exception ex){
        // Any exception becomes an error entry and a false result; rows already inserted before it
        // are not removed.
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"unbekannter Fehler beim Einfügen:") + ex.Message);
        return false;
      }
      return true;
    }
    /// <summary>
    /// changes an entry into the database
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>true on success, else false</returns>
    public bool bChange(ClientInfo oClientInfo)
    {
      Recordset rs;
      string sSql="";
      try {
        // The update is keyed by this ID, so 0 is rejected.
        if (oMember.get_lProp("ReservationPosAssignID",0)==0){
          oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Aktualisieren: ReservationPosAssignID nicht vergeben."));
          return false;
        }
        // Unlike bSave, the expression is built against an empty recordset from "1=2", so no
        // current row is required.
        rs=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockReservationPosAssignments","1=2","","",PublicEnums.wfEnumDataSources.wfDataSourceData);
        DynamicObjectTools.gbBuildUpdateExpression(oClientInfo,oMember,rs,"",ref sSql);
        if (sSql.bIsNotNullOrEmpty())
          DataMethods2.glDBUpdate(oClientInfo,"tdStockReservationPosAssignments",sSql,"ReservationPosAssignID=" + oMember.get_lProp("ReservationPosAssignID",0).ToString());
      }
      catch (Exception ex){
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"unbekannter Fehler beim Aktualisieren:") + ex.Message);
        return false;
      }
      return true;
    }
    /// <summary>
    /// deletes an assignment from the db
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>true on success, else false</returns>
    public bool bDelete(ClientInfo oClientInfo)
    {
      if (oMember.get_lProp("ReservationPosAssignID",0)==0) {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Löschen: Keine ReservationPosAssignID angegeben."));
        return false;
      } else {
        // Stock rows, then the assignment row, then its ident links are removed, all keyed by the
        // same ID.
        DataMethods2.glDBDelete(oClientInfo,"tdStockReservationAssignStocks","ReservationPosAssignID="+oMember.get_lProp("ReservationPosAssignID",0).ToString());
        DataMethods2.glDBDelete(oClientInfo,"tdStockReservationPosAssignments","ReservationPosAssignID="+oMember.get_lProp("ReservationPosAssignID",0).ToString());
        DataMethods2.glDBDelete(oClientInfo,"tdStockReservationPosAssignIdents","ReservationPosAssignID="+oMember.get_lProp("ReservationPosAssignID",0).ToString());
        // The position is reloaded only after the rows are gone, so its recalculated quantity no
        // longer includes this assignment; if the load fails the step is skipped and true is still
        // returned.
        ReservationPosition oReservationPosition=new ReservationPosition();
        if (oReservationPosition.bLoad(oClientInfo,oMember.get_lProp("ReservationPosID",0)))
          oReservationPosition.bSetAssignedQuantityToProductPlannung(oClientInfo);
      }
      return true;
    }
    /// <summary>
    /// Recalculates the quantity of the variants assigned to the assignment
    /// Deletes the Assignment, if no variant is assigned anymore
    /// </summary>
    /// <param name="oClientInfo">current ClientInfo</param>
    /// <returns>true on success, else false</returns>
    public bool bRefreshAssignmentFromAssignmentStocks(ClientInfo oClientInfo)
    {
      // The ID is needed both for the sum and for any delete that follows.
      int lReservationPosAssignID=oMember.get_lProp("ReservationPosAssignID",0);
      if (lReservationPosAssignID==0) {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Löschen: Keine ReservationPosAssignID angegeben."));
        return false;
      }

      // Sums BaseQuantity over the assignment's stock rows; with no rows the default zero is
      // returned.
      decimal cQuantity=DataMethods.gcGetDBValue(oClientInfo,"Sum(BaseQuantity) as SumBase","tdStockReservationAssignStocks","ReservationPosAssignID="+lReservationPosAssignID.ToString(),
        decimal.Zero,PublicEnums.wfEnumDataSources.wfDataSourceData);
      // A positive sum becomes the new BaseQuantity. Zero or less deletes the whole assignment
      // through bDelete, whose result is ignored.
      if (cQuantity>decimal.Zero){
        DataMethods2.glDBUpdate(oClientInfo,"tdStockReservationPosAssignments","BaseQuantity="+DataTypeFunctions.Str(cQuantity),
          "ReservationPosAssignID="+lReservationPosAssignID.ToString());
        // Selects this assignment's ident links for which no tdStockSerialNumbers row with a
        // matching IdentGroup exists in the warehouse of any of its stock rows.
        string sWhere="not exists ( "+
          "select *  from tdStockSerialNumbers  inner join tdStockReservationAssignStocks on tdStockReservationPosAssignIdents.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID "+
          "where tdStockSerialNumbers.StockWarehouseID=tdStockReservationAssignStocks.StockWarehouseID " +
          "and tdStockSerialNumbers.IdentGroup=tdStockReservationPosAssignIdents.IdentGroupID ) " +
          "and tdStockReservationPosAssignments.ReservationPosAssignID = " +lReservationPosAssignID.ToString();
          DataMethods2.glDBExecute(oClientInfo,"DELETE tdStockReservationPosAssignIdents "+
            "from tdStockReservationPosAssignIdents " +
            "inner join tdStockReservationPosAssignments on tdStockReservationPosAssignIdents.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID "+
            "WHERE "+sWhere);
      } else
          bDelete(oClientInfo);
      return true;
    }
    /// <summary>
    /// Rebuilds IdentGroups from the link table. Example: rows 5 and 7 give "5;7". With no rows it
    /// sets an empty string.
    /// </summary>
    private bool mbSetIdents(ClientInfo oClientInfo)
    {
      Recordset rs;
      FastString oIdentGroups=new FastString();
      int lReservationAssignID=oMember.get_lProp("ReservationPosAssignID",0);
      if (lReservationAssignID==0) {
        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,"Fehler beim Löschen: Keine ReservationPosAssignID angegeben."));
        return false;
      } else  {
        rs=DataMethods.grsGetDBRecordset(oClientInfo,"IdentGroupID","tdStockReservationPosAssignIdents","ReservationPosAssignID=" + lReservationAssignID.ToString(),"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
        while (!rs.EOF){
          // The separator goes before every value except the first, so the list never starts or
          // ends with ";".
          if (oIdentGroups.sString.bIsNotNullOrEmpty())
            oIdentGroups.bAppend(";");
          oIdentGroups.bAppend(rs.get_Item("IdentGroupID").lValue);
          rs.MoveNext();
        }
        oMember.set_Prop("IdentGroups",oIdentGroups.sString);
        return true;
      }
    }
  }
}
