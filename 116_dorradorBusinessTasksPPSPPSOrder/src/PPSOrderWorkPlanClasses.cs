/*
 * Loads, inserts, updates and deletes production work plan positions and production proposals as
 * rows in database tables. Each entity keeps its column values in a lazily created DynamicObject,
 * and the DynamicObjectTools helpers turn it into INSERT or UPDATE expressions. Every method
 * reports failure by adding a translated message to the ClientInfo error list and returning false,
 * so callers must check the result and then read that list. PPSOrderWorkPlanPositions is a keyed,
 * ordered list of positions. A proposal loaded by ID also fills its order and reference lists from
 * their own tables, and deleting it cascades to those children.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Resources;


namespace dorrador.BusinessTasks.PPS.PPSOrders
{
    /// <summary>
    /// One work plan position. Its fields live in oMember, and the row is keyed by
    /// PPSOrderWorkplanPosID and linked to its plan by PPSOrderWorkplanID.
    /// </summary>
    public class PPSOrderWorkPlanPosition
    {
        /// <summary>
        /// Created on first access through oMember, so callers never see null.
        /// </summary>
        private DynamicObject moMember = null;
        public DynamicObject oMember
        {
            get 
            {
                if (moMember == null) moMember = new DynamicObject();
                return moMember;
            }
        }

        #region public Functions

        /// <summary>
        /// The argument is matched against the PPSOrderWorkplanPosID column, so it must be a
        /// position ID. The row is then read by the recordset overload.
        /// </summary>
        public bool bLoad(ClientInfo oclientinfo, int lPPSOrderWorkplanID)
        {
            Recordset ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanPosID=" + lPPSOrderWorkplanID.ToString());
            return bLoad(oclientinfo, ors);
        }

        /// <summary>
        /// Fills oMember from the current row of rs. The caller positions the recordset, which lets
        /// list loaders pass each row in turn.
        /// </summary>
        public bool bLoad(ClientInfo oclientinfo, Recordset rs)
        {
            try
            {
                //Grunddaten des Arbeitsplanes laden
                if (DynamicObjectTools.gbInit(oMember, rs) == false)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Arbeitsplanes"));
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Arbeitsplanes:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Needs PPSOrderWorkplanID to be set first. A new position ID is drawn and written into
        /// oMember before the expression is built, so the key column is part of the INSERT.
        /// </summary>
        public bool bInsert(ClientInfo oclientinfo)
        {
            try
            {
                Recordset ors;
                string sFields = "";
                string sValues = "";
                int lID;
                string sSQL;

                int lPPSOrderWorkplanID = oMember.get_lProp("PPSOrderWorkplanID");
                if (lPPSOrderWorkplanID == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Arbeitsplanposition kann nicht eingefügt werden, da kein Arbeitsplan zugeordnet ist."));
                    return false;
                }

                // The next free ID comes from RecordID for this table. Even if the INSERT below
                // fails, oMember keeps this ID.
                lID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSOrderWorkplanPositions");

                oMember.set_Prop("PPSOrderWorkplanPosID", lID);

                // The condition 1=2 matches no row, so the recordset can only contribute its
                // column set to the expression builder.
                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "1=2");
                DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oMember, ors, "", ref sFields, ref sValues);

                sSQL = "INSERT INTO tdPPSOrderWorkplanPositions(" + sFields + ") VALUES(" + sValues + ")";
                // An affected-row count of 0 counts as failure. The same rule holds for the update
                // below.
                if (DataMethods2.glDBExecute(oclientinfo, sSQL) == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Arbeitsplanposition konnte nicht eingefügt werden."));
                    return false;
                }


                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen der Arbeitsplanposition:") + ex.Message);
                return false;
            }

        }

        /// <summary>
        /// Both the plan ID and the position ID must be nonzero. The WHERE clause uses only the
        /// position ID.
        /// </summary>
        public bool bUpdate(ClientInfo oclientinfo)
        {
            try
            {
                Recordset ors;
                string sExpression = "";

                int lPPSOrderWorkplanID = oMember.get_lProp("PPSOrderWorkplanID");
                int lPPSOrderWorkplanPosID = oMember.get_lProp("PPSOrderWorkplanPosID");

                if (lPPSOrderWorkplanID == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Arbeitsplanposition kann nicht aktualiesiert werden, da kein Arbeitsplan zugeordnet ist."));
                    return false;
                }

                if (lPPSOrderWorkplanPosID == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Arbeitsplanposition kann nicht aktualisiert werden, da die Position nicht existiert."));
                    return false;
                }


                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "1=2");
                DynamicObjectTools.gbBuildUpdateExpression(oclientinfo, oMember, ors, "", ref sExpression);

                // An empty expression skips the database call, and the method still returns true.
                if (sExpression.bIsNotNullOrEmpty()) //Datensatz nur updaten, wenn sich was geändert hat
                    if (DataMethods2.glDBUpdate(oclientinfo, "tdPPSOrderWorkplanPositions", sExpression, "PPSOrderWorkplanPosID=" + lPPSOrderWorkplanPosID.ToString()) == 0)
                    {
                        oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Arbeitsplanposition konnte nicht aktualisiert werden."));
                        return false;
                    }


                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Aktualisieren der Arbeitsplanposition:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Removes dependent data before the position row itself. The order is: the planning
        /// referenced by PlanningID, the group allocation entry, the planning allocation
        /// references, the rows in both allocation tables, and finally the position row.
        /// </summary>
        public bool bDelete(ClientInfo oclientinfo)
        {
            try
            {
                int lPlanningID = oMember.get_lProp("PlanningID");
                // A failure here or at the group allocation step returns false, and nothing after
                // it has run yet.
                if (lPlanningID != 0)
                    if (PPSOrderWorkPlanFunctions.glDeletePlan(oclientinfo, lPlanningID) == false)
                        return false;


                if (oMember.get_lProp("GroupAllocationID") != 0)
                {
                    ResourceGroup oResGrp=new ResourceGroup();
                    if (oResGrp.gbDeleteAllocationEntry(oclientinfo, oMember.get_lProp("GroupAllocationID")) == false)
                        return false;
                }

                //Referenzen aus den Planungen entfernen
                Planning oPlanning = new Planning();
                // This runs even when PlanningID or PlanningPosID is 0, and its result is not
                // checked.
                oPlanning.bRemoveFromAlloc(oclientinfo, oMember.get_lProp("PlanningID"), oMember.get_lProp("PlanningPosID"));


                
                // The delete counts returned here are not checked, so the method returns true even
                // when no rows matched.
                DataMethods2.glDBDelete(oclientinfo, "tdResourceGroupAllocations", "PPSOrderWorkplanPosID=" + oMember.get_lProp("PPSOrderWorkplanPosID").ToString());
                DataMethods2.glDBDelete(oclientinfo, "tdResourceCatalogAllocations", "PPSOrderWorkplanPosID=" + oMember.get_lProp("PPSOrderWorkplanPosID").ToString());
                
                DataMethods2.glDBDelete(oclientinfo, "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanPosID=" + oMember.get_lProp("PPSOrderWorkplanPosID").ToString());
                
                return true;
            }
            catch(Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Arbeitsplanposition:") + ex.Message);
                return false;
            }
            
        }

        #endregion

    }

    
    /// <summary>
    /// Class für die Liste in PPSOrderWorkplan
    /// </summary>
    public class PPSOrderWorkPlanPositions : IEnumerable
    {
        /// <summary>
        /// Stays null until a member first needs it. bClear sets it back to null.
        /// </summary>
        private Collection mcolWorkPlanPosition = null;
        

        #region public Functions

        /// <summary>
        /// Positional access. The value is cast straight to PPSOrderWorkPlanPosition, and what
        /// happens on an index out of range is left to Collection.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("oItem")]
        public PPSOrderWorkPlanPosition this[int lIndex]
        {
            get
            {
                if (mcolWorkPlanPosition == null) mcolWorkPlanPosition = new Collection();
                return (PPSOrderWorkPlanPosition)mcolWorkPlanPosition[lIndex];
            }
        }

        /// <summary>
        /// Lookup by key in the form "ID" plus the position ID. It returns null instead of failing
        /// when the key is missing.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("oItem")]
        public PPSOrderWorkPlanPosition this[string sKey]
        {
            get
            {
                if (mcolWorkPlanPosition == null) mcolWorkPlanPosition = new Collection();
                if (mcolWorkPlanPosition.get_bItemExists(sKey)) return (PPSOrderWorkPlanPosition)mcolWorkPlanPosition[sKey];
                return null;
            }
        }

        /// <summary>
        /// Gives 0 when the collection has never been created, without creating it.
        /// </summary>
        public int lCount()
        {
            if (mcolWorkPlanPosition == null) return 0;
            return mcolWorkPlanPosition.Count();
        }

        /// <summary>
        /// The key comes from the position ID, so position 42 gets key "ID42". A second position
        /// with the same ID is silently skipped, yet the method still returns true.
        /// </summary>
        public bool bAdd(PPSOrderWorkPlanPosition oWorkplanPosition, int lPos = -1)
        {
            if (mcolWorkPlanPosition == null) mcolWorkPlanPosition = new Collection();

            string sKey = "ID" + oWorkplanPosition.oMember.get_sProp("PPSOrderWorkplanPosID");
            if (this[sKey] == null)
            {
                // A negative lPos, or one above the current count, appends to the end. Otherwise
                // the item is inserted at lPos. For example, with 3 items, lPos 5 appends and lPos
                // 2 inserts.
                if (lPos < 0 || lPos > mcolWorkPlanPosition.Count())
                    mcolWorkPlanPosition.Add(oWorkplanPosition, sKey);
                else
                    mcolWorkPlanPosition.Add(oWorkplanPosition, sKey, lPos);
            }
            return true;
        }

        public bool bRemove(int lIndex)
        {
            if (mcolWorkPlanPosition == null) return false;
            // Only indexes above the count are rejected here. Other values go straight to
            // Collection.Remove.
            if (lIndex > mcolWorkPlanPosition.Count()) return false;
            mcolWorkPlanPosition.Remove(lIndex);
            return true;
        }

        /// <summary>
        /// IEnumerable für for-each
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            // Creating an empty collection here lets foreach run over a list that has never been
            // filled.
            if (mcolWorkPlanPosition == null) mcolWorkPlanPosition = new Collection();
            return mcolWorkPlanPosition.GetEnumerator();
        }

        /// <summary>
        /// Drops every entry by discarding the collection. The next access creates a new empty one.
        /// </summary>
        public bool bClear()
        {
            mcolWorkPlanPosition = null;
            return true;
        }
        #endregion

    }

    /// <summary>
    /// Klasse für die Fertigungsdispo
    /// </summary>
    public class PPSProposal
    {
        /// <summary>
        /// The member object and both child lists are created on first access through their
        /// properties.
        /// </summary>
        private DynamicObject moMember = null;
        private PPSProposalReferences moReferences = null;
        private PPSProposalOrders moOrders = null;



        #region public Properties

        public PPSProposalReferences oReferences
        {
            get
            {
                if (moReferences == null) moReferences = new PPSProposalReferences();
                return moReferences;
            }
        }

        public PPSProposalOrders oOrders
        {
            get
            {
                if (moOrders == null) moOrders = new PPSProposalOrders();
                return moOrders;
            }
        }

        public DynamicObject oMember
        {
            get
            {
                if (moMember == null) moMember = new DynamicObject();
                return moMember;
            }
        }

        #endregion

        #region public Functions

        /// <summary>
        /// Loads in three steps: the header row, then each order row, then each reference row. Any
        /// child whose load fails stops the method with false, leaving the lists partly filled.
        /// </summary>
        public bool bLoad(ClientInfo oclientinfo, int lPPSProposalID)
        {
            try
            {
                Recordset ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSProposals", "PPSProposalID=" + lPPSProposalID.ToString());
                if (bLoad(oclientinfo, ors) == false) return false;

                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalOrders", "PPSProposalID=" + lPPSProposalID.ToString());
                // Each child's bLoad reads the current row, and MoveNext is called only after the
                // child is added.
                while (ors.EOF == false)
                {
                    PPSProposalOrder oOrder = new PPSProposalOrder();
                    if (oOrder.bLoad(oclientinfo, ors) == false) return false;

                    this.oOrders.bAdd(oOrder);
                    ors.MoveNext();

                }

                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalReferences", "PPSProposalID=" + lPPSProposalID.ToString());
                while (ors.EOF == false)
                {
                    PPSProposalReference oRef = new PPSProposalReference() ;
                    if (oRef.bLoad(oclientinfo, ors) == false) return false;

                    this.oReferences.bAdd(oRef);
                    ors.MoveNext();

                }

                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Fertigungsdispoeintrag:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Fills only the header fields. The child lists are filled only by the ID overload.
        /// </summary>
        public bool bLoad(ClientInfo oclientinfo, Recordset rs)
        {
            try
            {
                if (DynamicObjectTools.gbInit(oMember, rs) == false)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Fertigungsdispo"));
                    return false;
                }

               

                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Fertigungsdispoeintrag:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Needs ProductID. Before the INSERT it sets the new ID, the creation time, the current
        /// user and, when DivisionNr is 0, the client's division number.
        /// </summary>
        public bool bInsert(ClientInfo oclientinfo)
        {
            try
            {
                Recordset ors;
                string sFields = "";
                string sValues = "";
                int lID;
                string sSQL;

                int lProductID = oMember.get_lProp("ProductID");
                if (lProductID == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Der Fertigungsdispoeintrag kann nicht eingefügt werden, da kein Artikel zugeordnet ist."));
                    return false;
                }

                lID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSProposals");

                oMember.set_Prop("PPSProposalID", lID);
                oMember.set_Prop("CreationDate", System.DateTime.Now );
                oMember.set_Prop("CreationUser", oclientinfo.oClientProperties.sCurrentUser);

               


                // An explicit nonzero DivisionNr is kept. Only 0 is replaced by the client
                // default.
                if (oMember.get_lProp("DivisionNr") == 0) oMember.set_Prop("DivisionNr", (oclientinfo.oClientProperties.lDivisionNr));

                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSProposals", "1=2");
                DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oMember, ors, "", ref sFields, ref sValues);

                sSQL = "INSERT INTO tdPPSProposals(" + sFields + ") VALUES(" + sValues + ")";
                if (DataMethods2.glDBExecute(oclientinfo, sSQL) == 0)
                {
                    // The ID goes back to 0 so the object is not treated as stored. bSave then
                    // refuses it.
                    oMember.set_Prop("PPSProposalID", 0);
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Fertigungsdispoeintrag konnte nicht eingefügt werden."));
                    return false;
                }

                //Event werfen
                DynamicObject oEvent = new DynamicObject();
                oEvent.set_Prop("Proposal", this);
                oEvent.set_Prop("Return", true);

                SysEvents.gbRaiseAfterEventObject(oclientinfo, "PPSOrders_PPSProposal", "Insert", "", oEvent);

                return oEvent.get_bProp("Return");
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen des Fertigungsdispoeintrag:") + ex.Message);
                return false;
            }

        }

        /// <summary>
        /// Needs a nonzero PPSProposalID, which is set by bInsert or bLoad. Unlike the position
        /// update, the stored row itself is read and passed to the expression builder.
        /// </summary>
        public bool bSave(ClientInfo oclientinfo)
        {
            try
            {
                int lPPSProposalID;
                Recordset ors;
                string sExpression = "";


                lPPSProposalID = oMember.get_lProp("PPSProposalID");

                if (lPPSProposalID == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Der Fertigungsdispoeintrag kann nicht gespeichert werden, da er nicht initialisiert wurde."));
                    return false;
                }

                

                ors = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSProposals", "PPSProposalID=" + lPPSProposalID.ToString());
                DynamicObjectTools.gbBuildUpdateExpression(oclientinfo, oMember, ors, "", ref sExpression);
                
              
                
                
                // Nothing is written when the builder returns an empty expression, and the method
                // returns true.
                if (sExpression.bIsNotNullOrEmpty()) //Datensatz nur updaten, wenn sich was geändert hat
                    if (DataMethods2.glDBUpdate(oclientinfo, "tdPPSProposals", sExpression, "PPSProposalID=" + lPPSProposalID.ToString()) == 0)
                    {
                        oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Der Fertigungsdispoeintrag konnte nicht gespeichert werden."));
                        return false;
                    }




                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Speichern des Fertigungsdispoeintrags:") + ex.Message);
                return false;
            }

        }





        /// <summary>
        /// Deletes the header row first, then calls bDelete on each loaded reference and order.
        /// Only children currently held in the lists are removed.
        /// </summary>
        public bool bDelete(ClientInfo oclientinfo)
        {
            try
            {


                // The result is not checked. If a child delete below fails, the method returns
                // false after the header row is already gone.
                DataMethods2.glDBDelete(oclientinfo, "tdPPSProposals", "PPSProposalID=" + oMember.get_lProp("PPSProposalID").ToString());


                foreach (PPSProposalReference oRef in oReferences)
                    if (oRef.bDelete(oclientinfo) == false) return false;
                   

                foreach (PPSProposalOrder oOrder in oOrders)
                    if (oOrder.bDelete(oclientinfo) == false) return false;
                    

                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Arbeitsplanes:") + ex.Message);
                return false;
            }

        }

        #endregion
    }
}
