/*
 * Loads, edits, inserts, saves and deletes one stock reservation header from tdStockReservations,
 * whose column values live in a dynamic property bag, together with its positions from
 * tdStockReservationPositions. A header can be filled from a recordset row, from its ID, or from
 * the child elements of an XML document. Before writing, bInsert and bSave fill in missing
 * defaults for number, date, division and user, and cut the matchcode to 50 characters. bSave also
 * renumbers the positions and, if ChangeAvailable changed, reloads them and refreshes their
 * production planning. bDelete removes the positions and then the header inside one transaction,
 * and failures are reported through oClientInfo.oErrors with a false return.
 */
using System;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Stock.StockReservation
{
    public class Reservation
    {
        /// <summary>
        /// Property bag holding the header's column values by name; the getter creates it on first
        /// access, so oMember is never null for callers.
        /// </summary>
        private DynamicObject moMember;
        public DynamicObject oMember
        {
            get
            {
                if (moMember == null)
                {
                    moMember = new DynamicObject();
                }
                return moMember;
            }
        }

        /// <summary>
        /// Position collection, also created lazily by its getter; bLoadPosititions clears this
        /// field so the getter starts a fresh collection.
        /// </summary>
        private ReservationPositions moPositions;
        public ReservationPositions oPositions
        {
            get
            {
                if (moPositions == null)
                {
                    moPositions = new ReservationPositions();
                }
                return moPositions;
            }
        }

        /// <summary>
        /// Copies the current row of an already opened recordset into oMember; an exhausted
        /// recordset returns false without adding an error.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, Recordset rs)
        {
            if(rs.EOF)
            {
                return false;
            }
            DynamicObjectTools.gbInit(oMember, rs);
            return true;
        }

        public bool bLoad(ClientInfo oClientInfo, int lReservationID)
        {
            return bLoad(oClientInfo, lReservationID, false);
        }

        /// <summary>
        /// An ID of 0 returns false silently, while a valid ID with no matching row adds a
        /// translated error; positions are read only when bWithPositions is true.
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo, int lReservationID, bool bWithPositions)
        {
            if (lReservationID == 0)
            {
                return false;
            }

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservations",
                "ReservationID=" + lReservationID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Reseriverung:") + lReservationID.ToString());
                return false;
            }
            DynamicObjectTools.gbInit(oMember, rs);

            if(bWithPositions)
            {
                bLoadPosititions(oClientInfo);
            }
            return true;

        }
        /// <summary>
        /// Needs a non-zero ReservationID in oMember; that ID is used to select every position row
        /// of the reservation.
        /// </summary>
        public bool bLoadPosititions(ClientInfo oClientInfo)
        {
            if(oMember.get_lProp("ReservationID", 0) == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine gültige ReservationID angegeben."));
                return false;
            }
            // Dropping the old collection lets the oPositions getter build a new one, so repeated
            // loads replace the positions instead of adding them twice.
            moPositions = null;
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationPositions", 
                "ReservationID=" + oMember.get_lProp("ReservationID",0).ToString(), 
                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {
                ReservationPosition oReservationPos = new ReservationPosition();
                oReservationPos.bLoad(oClientInfo, rs);
                oPositions.bAdd(oReservationPos, -1);
                rs.MoveNext();
            }



            return true;
        }

        /// <summary>
        /// Null or empty input and unparsable XML both return false without an error message;
        /// otherwise each child element of the root is set as a property named after the element,
        /// with its text as the value.
        /// </summary>
        public bool bSetValues(ClientInfo oClientInfo, string sXML)
        {
            if(sXML.bIsNullOrEmpty())
            {
                return false;
            }
            XmlDocument xmlDoc = new XmlDocument();

            if(!xmlDoc.loadXML(sXML))
            {
                return false;
            }
            foreach (XmlNode child in xmlDoc.documentElement.childNodes())
            {
                oMember.set_Prop(child.nodeName, child.text);
            }
            return true;
        }

        /// <summary>
        /// Creates a new header row and rejects objects that already carry a ReservationID; any
        /// exception is caught and reported as a translated error plus the exception message.
        /// </summary>
        public bool bInsert(ClientInfo oClientInfo, int lSaveMode)
        {
            try
            {
                string sSQL;
                string sReservationNumber;
                string sColumns = "";
                string sValues = "";

                if (oMember.get_lProp("ReservationID", 0) != 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Einfügen: ReservationID bereits vergeben."));
                    return false;
                }
                //Datensätze mit den gegebenen Werten
                oMember.set_Prop("ReservationID", RecordID.glGetNextRecordID(oClientInfo, "tdStockReservations"));
                if (oMember.get_sProp("ReservationNumber", "").bIsNullOrEmpty())
                {
                    sReservationNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "StockReservations");
                    oMember.set_Prop("ReservationNumber", sReservationNumber);
                }

                if(oMember.get_sProp("ReservationDate", "").bIsNullOrEmpty())
                {
                    oMember.set_Prop("ReservationDate", DateTime.Today);
                }

                oMember.set_Prop("SavedMode", lSaveMode);

                if (oMember.get_lProp("DivisionNr", 0) == 0)
                {
                    oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                }
                if (oMember.get_sProp("UserInitials", "").bIsNullOrEmpty())
                {
                    oMember.set_Prop("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
                }
                // Writes an explicit 0 so the AddressID property exists even when it was never
                // set.
                if (oMember.get_lProp("AddressID", 0) == 0)
                {
                    oMember.set_Prop("AddressID", 0);
                }

                //Länge des Matchcode anpassen falls der Matchcode zu lange ist. 
                oMember.set_Prop("Matchcode", StringFunctions.Left(oMember.get_sProp("Matchcode", ""), 50));

                // The condition 1=2 returns no rows; the recordset only supplies the table's
                // columns for building the insert expression.
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservations", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);


                DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oMember, rs, "", ref sColumns, ref sValues);
                sSQL = "INSERT INTO tdStockReservations(" + sColumns + ") VALUES(" + sValues + ")";

                DataMethods2.glDBExecute(oClientInfo, sSQL);

                return true;

            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Sitzung kann nicht angelegt werden:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Updates an existing header. When no ID is set, it falls back to the unsaved reservation
        /// (SavedMode 0) of the same address and current user, e.g. AddressID 42 and user AB give
        /// the condition AddressID=42 AND UserInitials='AB' AND SavedMode = 0.
        /// </summary>
        public bool bSave(ClientInfo oClientInfo, int lSaveMode)
        {
            Recordset rs;
            string sWhere;
            string sSQL = "";

            string sNumber;

            if (oMember.get_lProp("ReservationID", 0) == 0)
            {
                oMember.set_Prop("ReservationID", DataMethods.glGetDBValue(oClientInfo, "ReservationID", "tdStockReservations", "AddressID=" + oMember.get_lProp("AddressID", 0).ToString() +
                    " AND UserInitials =" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + " AND SavedMode = 0", 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
            }

            // No matching unsaved reservation leaves the ID at the lookup default of 0, which ends
            // the save with an error.
            if (oMember.get_lProp("ReservationID", 0) == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine gültige ReservationID angegeben."));
                return false;
            }

            if (oMember.get_sProp("ReservationNumber", "").bIsNullOrEmpty())
            {
                sNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "StockReservations");
                oMember.set_Prop("ReservationNumber", sNumber);
            }
            if (oMember.get_sProp("ReservationDate", "").bIsNullOrEmpty())
            {
                oMember.set_Prop("ReservationDate", DateTime.Today);
            }

            oMember.set_Prop("SavedMode", lSaveMode);

            if (oMember.get_lProp("DivisionNr", 0) == 0)
            {
                oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            }
            if (oMember.get_sProp("UserInitials", "").bIsNullOrEmpty())
            {
                oMember.set_Prop("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
            }

            //Länge des Matchcode anpassen falls der Matchcode zu lange ist. 
            oMember.set_Prop("Matchcode", StringFunctions.Left(oMember.get_sProp("Matchcode", ""), 50));

            sWhere = "ReservationID=" + oMember.get_lProp("ReservationID", 0).ToString();

            // The stored row is read before the update, so rs still holds the old values used for
            // the ChangeAvailable comparison below.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservations", sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs.EOF)
            {
                //Fehler Reservierung nicht gefunden
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Aktualisieren der Reservierung:") + oMember.get_lProp("ReservationID", 0).ToString());
                return false;
            }

            DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oMember, rs, "", ref sSQL);
            // An empty update expression returns true early, so the position renumbering and the
            // planning refresh are skipped as well.
            if(sSQL.bIsNullOrEmpty())
            {
                return true;
            }
            bool bRefreshProdPlanning = false;
            // This compares the stored ChangeAvailable with the new value; it must run before
            // glDBUpdate, while rs still reflects the old row.
            if(!(rs.get_Item("ChangeAvailable").lValue == oMember.get_lProp("ChangeAvailable", 0)))
            {
                bRefreshProdPlanning = true;
            }

            DataMethods2.glDBUpdate(oClientInfo, "tdStockReservations", sSQL, sWhere);

            //geänderte Reservierungsnr. alle zugeordneten Positionsnr. anpassen
            DataMethods2.glDBUpdate(oClientInfo, "tdStockReservationPositions",
                "ReservationPosNumber=" + DataTools.gsStr2Sql(oMember.get_sProp("ReservationNumber", "") + ".") + " + cast(ReservationPosIndex as nvarchar(10))",
                "ReservationID=" + oMember.get_lProp("ReservationID", 0).ToString());

            // Positions are reloaded from the database so each one refreshes its planning from its
            // stored state after the header update.
            if(bRefreshProdPlanning)
            {
                bLoadPosititions(oClientInfo);
                foreach (ReservationPosition oReservPos in oPositions)
                {
                    oReservPos.bRefreshProductPlanning(oClientInfo);
                }
            }
            

            return true;
        }

        /// <summary>
        /// Deletes the header and all its positions; a zero ID returns false before any transaction
        /// is opened.
        /// </summary>
        public bool bDelete(ClientInfo oClientInfo)
        {
            if (oMember.get_lProp("ReservationID", 0) == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen: Keine ReservationID angegeben."));
                return false;
            }
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
            // The positions are reloaded from the database first, so every stored position is
            // deleted even if they were never loaded.
            bLoadPosititions(oClientInfo);
            foreach(ReservationPosition oReservPos in oPositions)
            {
                // A single failed position delete rolls back the whole transaction, so no position
                // delete is kept and the header is kept.
                if(!oReservPos.bDelete(oClientInfo))
                {
                    //Positionen konnten nicht ordentlich gelöscht werden. => Abbruch
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }
            }

            // The header row is deleted only after all positions are gone, and the commit follows
            // it directly.
            DataMethods2.glDBDelete(oClientInfo, "tdStockReservations", "ReservationID=" + oMember.get_lProp("ReservationID", 0).ToString());
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

            return true;
        }
    }

}
