/*
 * Creates stock reservations and keeps them current. A reservation is a header in
 * tdStockReservations with positions. Each position has assignments, and each assignment splits
 * into rows in tdStockReservationAssignStocks, one per stock warehouse row. Positions are added
 * for the current user's unsaved reservation or for a sales-order position. gbAssignReservation
 * then opens a transaction, writes the assignment rows and calls gbSetStockWarehouses to spread
 * the needed base quantity over matching, unlocked stock rows. Other helpers remove assignments or
 * delete positions, or sum reserved and assigned quantities when the UseReservation general
 * property is on. All members are static and share nothing but the ClientInfo passed in. Failures
 * add translated text to oClientInfo.oErrors and return false or 0.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.BusinessTasks.Stock.StockReservation;


namespace dorrador.BusinessTasks.Stock.StockReservation
{
	/// <summary>
	/// Holds no fields; every member is static and works only through the ClientInfo argument, so
	/// calls from different clients share no state here.
	/// </summary>
	public class ReservationFunctions
    {
		/// <summary>
		/// Adds a position with no variant XML. It passes an empty string, so the stored
		/// VariantInfo is empty.
		/// </summary>
		public static bool gbInsertProduct(ClientInfo oClientInfo, int lAddressID, int lProductID, int lReservationID)
		{
			return gbInsertProduct( oClientInfo,  lAddressID,  lProductID,  lReservationID,  "");
		}

		/// <summary>
		/// Maps the position ID from glInsertProduct to a flag: any non-zero ID is true, and 0
		/// means the insert or the reservation creation failed.
		/// </summary>
		public static bool gbInsertProduct(ClientInfo oClientInfo, int lAddressID, int lProductID, int lReservationID,  string sVariantXML)
		{
            return glInsertProduct(oClientInfo, lAddressID, lProductID, lReservationID, sVariantXML) !=0;
		}

		/// <summary>
		/// Passes the address ID as the show reference ID together with the fixed entity value
		/// 1000. A newly created header records both, and the position copies them as
		/// RelReferenceID and RelReferenceEntityID.
		/// </summary>
		public static int glInsertProduct(ClientInfo oClientInfo, int lAddressID, int lProductID, int lReservationID,  string sVariantXML)
		{
            return glInsertProduct(oClientInfo, lAddressID, lProductID, lReservationID, sVariantXML, lAddressID, 1000);
        }

		/// <summary>
		/// Returns the new ReservationPosID, or 0. A non-zero lReservationID is used as given. With
		/// 0, the lookup picks the reservation for this address owned by the current user whose
		/// SavedMode is still 0, so each user gathers products for an address in one unsaved
		/// reservation until it is saved. The two show reference values go both into a newly
		/// created header and into the position's relation fields.
		/// </summary>
		public static int glInsertProduct(ClientInfo oClientInfo, int lAddressID, int lProductID, int lReservationID,  string sVariantXML,int lShowReferenceID,int lShowReferenceEntityID)
		{
			if (lReservationID == 0)
			{
				// Reservation bestimmen
				lReservationID = DataMethods.glGetDBValue(oClientInfo,"ReservationID", "tdStockReservations", "AddressID=" + lAddressID.ToString() + " AND UserInitials =" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + " AND SavedMode = 0");
				// Reservation erzeugen falls nicht gefunden
				if (lReservationID == 0) lReservationID = mlCreateNewReservation(oClientInfo,lAddressID,lShowReferenceID,lShowReferenceEntityID);
			}

			// Position einfügen
			int lReservationPosID;
			// mlInsertReservationPos gets the reference pair too. A non-zero lShowReferenceID
			// becomes the position's relation directly; with 0, the relation is copied from the
			// header row.
			lReservationPosID = mlInsertReservationPos(oClientInfo,lReservationID,lProductID,sVariantXML,lShowReferenceID,lShowReferenceEntityID);
			return lReservationPosID;
		}

		/// <summary>
		/// Works without a combination row (lOrderPosCombID 0), so product, unit and delivery date
		/// come from the sales order position itself.
		/// </summary>
		public static int glCreateSalesOrderPosReservation(ClientInfo oClientInfo,int lOrderPosID,decimal cQuantity)
		{
		    return glCreateSalesOrderPosReservation(oClientInfo, lOrderPosID, cQuantity,0);
        }

        /// <summary>
        /// Derives the stock variant XML from the order position, or from its combination row,
        /// before delegating. The two boolean flags are passed as given to gsGetStockVariantXml.
        /// </summary>
        public static int glCreateSalesOrderPosReservation(ClientInfo oClientInfo,int lOrderPosID,decimal cQuantity,int lOrderPosCombID)
        {
            string sVariantXml = BusinessTasks.Sales.Orders.SalesOrderPosTools.gsGetStockVariantXml(oClientInfo, lOrderPosID, lOrderPosCombID, true, false);
            return glCreateSalesOrderPosReservation(oClientInfo, lOrderPosID, cQuantity, lOrderPosCombID, sVariantXml);
        }
		
		/// <summary>
		/// Links a sales order position to a reservation position and returns the new
		/// ReservationPosID, or 0 after adding an error. One reservation per order is shared by all
		/// its positions. It is found through ShowReferenceID = OrderID and ShowReferenceEntityID =
		/// 3000, or created with those values. The new position references the order's MainPosID
		/// with entity 3150. Its Quantity, Unit and DeliveryDate then come from the order data.
		/// </summary>
		public static int glCreateSalesOrderPosReservation(ClientInfo oClientInfo,int lOrderPosID,decimal cQuantity,int lOrderPosCombID,string sVariantXml)
		{
			int lOrderID;
			// glGetDBValue yields 0 when no order position matches, and that case is handled as a
			// missing order.
			lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID.ToString());
			
			if (lOrderID == 0)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln des Belegs"));
				return 0;
			}
			
			// ggf. vorhandene Reservierungen durchsuchen
			int lReservationID;
			// The lookup filters only on the order reference, not on user or SavedMode, so any
			// user's reservation for this order is reused.
			lReservationID = DataMethods.glGetDBValue(oClientInfo, "ReservationID", "tdStockReservations", "ShowReferenceID=" + lOrderID.ToString() 
				+ " AND ShowReferenceEntityID=3000");

			int lAddressID;
			if (lReservationID == 0)
			{
				// Reservation aufbauen
                BusinessTasks.Stock.StockReservation.Reservation oReservation;
                // The header object is only loaded when a new reservation has just been created,
                // to stamp it with the order number.
                oReservation = new BusinessTasks.Stock.StockReservation.Reservation();

                Recordset rsDBRecordset;
                // One read supplies the address for the new header and the number and matchcode
                // copied onto it, so a missing order row stops the method before anything is
                // inserted.
                rsDBRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID,OrderNumber,Matchcode", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
				if (rsDBRecordset.EOF)
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Belegdaten"));
					return 0;
				}
				
				// The new header gets the order's address, the order ID as show reference and the
				// entity value 3000. The order lookup above matches on those values, so later
				// positions of the same order find this header.
				lReservationID = mlCreateNewReservation(oClientInfo,rsDBRecordset.get_Item("AddressID").lValue,lOrderID,3000);
				
				if (lReservationID == 0)
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen der Reservierung"));
					return 0;
				}
				
				// Reservierung nachlesen und Belegnummer übergeben
				if (oReservation.bLoad(oClientInfo,lReservationID))
				{
					oReservation.oMember.set_Prop("ReservationNumber",rsDBRecordset.get_Item("OrderNumber").sValue);
					oReservation.oMember.set_Prop("Matchcode",rsDBRecordset.get_Item("Matchcode").sValue);
					oReservation.bSave(oClientInfo,-1);
				}
				
				// The address is read from the recordset while it is still open, for use as the
				// position's address.
				lAddressID = rsDBRecordset.get_Item("AddressID").lValue;
			}
			else
			{
				// An existing reservation is reused as is, and the address is read again from the
				// order for glInsertProduct.
				lAddressID = DataMethods.glGetDBValue(oClientInfo,"AddressID", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
			}
			
			// Position zur Reservierung erstellen
            ReservationPosition oReservationPos;
            oReservationPos = new ReservationPosition();
            Recordset rsPosPosition;

            // With a combination ID, product and unit come from the combination row, using its
            // BaseUnit aliased as Unit. MainPosID and DeliveryDate still come from the order
            // position. The aliases keep the column names the same for both queries, so the code
            // below reads either recordset alike.
            if (lOrderPosCombID == 0)
            {
                rsPosPosition = DataMethods.grsGetDBRecordset(oClientInfo, "MainPosID,ProductID,Unit,DeliveryDate", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID.ToString());
            }
            else
            {
                rsPosPosition = DataMethods.grsGetDBRecordset(oClientInfo, "p.MainPosID,comb.ProductID,comb.BaseUnit AS Unit,p.DeliveryDate", "tdSalesOrderPos p INNER JOIN tdSalesOrderPosCombinations comb ON comb.OrderPosID=p.OrderPosID", "OrderPosCombID=" + lOrderPosCombID.ToString());
            }
            
			if (rsPosPosition.EOF)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Positionsdaten"));
				return 0;
			}
			
			int lReservationPosID;
			// lReservationID is non-zero here, so glInsertProduct skips its user-based lookup and
			// inserts straight into the order's reservation. MainPosID and 3150 become the
			// position's relation.
			lReservationPosID = glInsertProduct(oClientInfo,lAddressID,
                rsPosPosition.get_Item("ProductID").lValue, lReservationID, sVariantXml, rsPosPosition.get_Item("MainPosID").lValue, 3150);
			if (lReservationPosID == 0)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen der Reservierungsposition"));
				return 0;
			}
			
			// Reloads the inserted position so that its stored values and its oVariants collection
			// are available for the quantity check below.
			if (!oReservationPos.bLoad(oClientInfo,lReservationPosID))
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Reservierungsposition"));
				return 0;
			}
			
			decimal cBaseQuantity;
			cBaseQuantity = 0;
			// cBaseQuantity receives cQuantity expressed in the product's base unit, converted
			// from the order unit. It stays 0 if the conversion does not set it.
			BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo,cQuantity,rsPosPosition.get_Item("Unit").sValue,rsPosPosition.get_Item("ProductID").lValue,ref cBaseQuantity);
			// When the position's stored Quantity exceeds the order's base quantity and the
			// position has exactly one variant, that variant's BaseQuantity is lowered to the
			// order amount. With no variant or several variants, nothing is changed here.
			if (oReservationPos.oMember.get_cProp("Quantity")> cBaseQuantity && oReservationPos.oVariants.lCount() == 1)
			{
                ReservationPosVariant ov;
                ov = oReservationPos.oVariants[0];
                ov.oMember.set_Prop("BaseQuantity", cBaseQuantity);
				ov.bSave(oClientInfo);
			}
			
			// Menge in der Position setzen
			oReservationPos.oMember.set_Prop("Quantity",cQuantity);
			oReservationPos.oMember.set_Prop("Unit",rsPosPosition.get_Item("Unit").sValue);
			oReservationPos.oMember.set_Prop("DeliveryDate",rsPosPosition.get_Item("DeliveryDate").dtValue);
			
			// If this save fails, the method returns 0, but the inserted position row remains.
			if (!oReservationPos.bSave(oClientInfo))
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Reservierungsposition"));
				return 0;
			}
			
			return lReservationPosID;
		}

		/// <summary>
		/// Deletes one reservation position and drops the header too when that was its last
		/// position. The ReservationID is read before bDelete, because the position is gone
		/// afterwards. Returns false only when bDelete fails.
		/// </summary>
		public static bool gbDeleteProduct(ClientInfo oClientInfo,int lReservationPosID)
		{
            ReservationPosition oReservationPosition;
            oReservationPosition = new ReservationPosition();
			oReservationPosition.bLoad(oClientInfo,lReservationPosID);
			int lReservationID;
			lReservationID = oReservationPosition.oMember.get_lProp("ReservationID");
			if (!oReservationPosition.bDelete(oClientInfo)) return false;
			// Falls im Beleg nur diese Position war, kann die Reservierung gleich mit gelöscht werden
			if (DataMethods.glGetDBCount(oClientInfo, "tdStockReservationPositions", "ReservationID=" + lReservationID.ToString(), "*") == 0)  DataMethods2.glDBDelete(oClientInfo, "tdStockReservations", "ReservationID=" + lReservationID.ToString());
			return true;
		}

		/// <summary>
		/// Removes the variant with lMainVariantID from a position through bDeleteVariant. It then
		/// applies the same header cleanup, which only fires when the reservation has no positions
		/// left at all; removing a variant alone never removes the header.
		/// </summary>
		public static bool gbDeleteProductVariant(ClientInfo oClientInfo, int lReservationPosID, int lMainVariantID)
		{
            ReservationPosition oReservationPosition;
            oReservationPosition = new ReservationPosition();
            ReservationPosVariant oReservationPositionVariant;
            oReservationPositionVariant = new ReservationPosVariant();

            oReservationPosition.bLoad(oClientInfo,lReservationPosID);
			int lReservationID;
			lReservationID = oReservationPosition.oMember.get_lProp("ReservationID");
			if (!oReservationPosition.bDeleteVariant(oClientInfo,lMainVariantID)) return false;
			// Falls im Beleg nur diese Position war, kann die Reservierung gleich mit gelöscht werden
			if (DataMethods.glGetDBCount(oClientInfo, "tdStockReservationPositions", "ReservationID=" + lReservationID.ToString(), "*") == 0)  DataMethods2.glDBDelete(oClientInfo, "tdStockReservations", "ReservationID=" + lReservationID.ToString());
			return true;
		}

		/// <summary>
		/// Marks every position of a reservation as completed. It stops at the first position whose
		/// flag cannot be set and returns false. Positions handled before that keep their new flag,
		/// since no transaction is opened here.
		/// </summary>
		public static bool gbSetAllComplete(ClientInfo oclientinfo, int lReservationID)
		{
            Reservation oReservation;
            oReservation = new Reservation();

            // The extra true argument is passed to bLoad, and the loop relies on oPositions being
            // filled by this load.
            if (!oReservation.bLoad(oclientinfo,lReservationID,true)) return false;
			foreach (ReservationPosition oPosition in oReservation.oPositions)
			{
				if (!oPosition.bSetCompletedFlag(oclientinfo,true)) return false;
			}
			return true;
		}
		
		/// <summary>
		/// Removes the link between one assignment and one stock warehouse row. It returns true
		/// without doing anything when no such row exists.
		/// </summary>
		public static bool gbRemoveAssignStock(ClientInfo oClientInfo,int lReservationPosAssignID,int lStockWarehouseID)
		{
			Recordset rsDBRecordset;
            ReservationAssignments oReservationPosAssignments;
            oReservationPosAssignments = new ReservationAssignments();

            rsDBRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationAssignStocks", 
				"ReservationPosAssignID=" + lReservationPosAssignID.ToString() + " AND StockWarehouseID=" + lStockWarehouseID.ToString());
			// Only an existing row is deleted, and the assignment's totals are refreshed from its
			// remaining stock rows afterwards.
			if (!rsDBRecordset.EOF)
			{
				// A row with a non-zero QuantityRemoved has already been used in a stock booking.
				// It is refused and the method returns false.
				if (rsDBRecordset.get_Item("QuantityRemoved").cValue != 0)
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Diese Zuordnung kann nicht gelöscht werden, da diese schon in einer Lagerbuchung verwendet wird."));
					return false;
				}
				DataMethods2.glDBDelete(oClientInfo, "tdStockReservationAssignStocks", "ReservationPosAssignID=" + lReservationPosAssignID.ToString() 
					+ " AND StockWarehouseID=" + lStockWarehouseID.ToString());
				
				// Reload and refresh recompute the assignment's totals from the stock rows still
				// linked to it.
				oReservationPosAssignments.bLoad(oClientInfo,lReservationPosAssignID);
				oReservationPosAssignments.bRefreshAssignmentFromAssignmentStocks(oClientInfo);
			}
			return true;
			
		}

		/// <summary>
		/// Uses defaults: cMaxBaseQuantity 0 takes the full reserved quantity, and no sub-quantity
		/// mode is used.
		/// </summary>
		public static bool gbAssignReservation(ClientInfo oClientInfo,int lReservationPosID,int lWarehouseID,int lMainVariantID,string sVariantXML)
		{
			return gbAssignReservation(oClientInfo,lReservationPosID,lWarehouseID,lMainVariantID,sVariantXML,0,false);
		}
		
		/// <summary>
		/// Adds a cap on the base quantity to assign, but still allows the reservation position to
		/// be enlarged when the cap exceeds it.
		/// </summary>
		public static bool gbAssignReservation(ClientInfo oClientInfo,int lReservationPosID,int lWarehouseID,int lMainVariantID,string sVariantXML,decimal cMaxBaseQuantity)
		{
			return gbAssignReservation(oClientInfo,lReservationPosID,lWarehouseID,lMainVariantID,sVariantXML,cMaxBaseQuantity,false);
		}
		/// <summary>
		/// bIsSubQuantity only matters when variant XML is given. It then adds node quantities to
		/// existing assignments instead of leaving those assignments unchanged.
		/// </summary>
		public static bool gbAssignReservation(ClientInfo oClientInfo,int lReservationPosID,int lWarehouseID,int lMainVariantID,string sVariantXML,decimal cMaxBaseQuantity,bool bIsSubQuantity)
        {
            return gbAssignReservation(oClientInfo, lReservationPosID, lWarehouseID, lMainVariantID, sVariantXML, cMaxBaseQuantity, bIsSubQuantity,false);
        }
        /// <summary>
        /// bNoUpdateReservationPos set to true clips the cap to the reserved quantity instead of
        /// enlarging the position.
        /// </summary>
        public static bool gbAssignReservation(ClientInfo oClientInfo,int lReservationPosID,int lWarehouseID,int lMainVariantID,string sVariantXML,decimal cMaxBaseQuantity,bool bIsSubQuantity, bool bNoUpdateReservationPos)
        {
            return gbAssignReservation(oClientInfo, lReservationPosID, lWarehouseID, lMainVariantID, sVariantXML, cMaxBaseQuantity, bIsSubQuantity, bNoUpdateReservationPos, 0);
        }
        /// <summary>
        /// A movement type of 0 lets gbSetStockWarehouses fall back to the
        /// ReservationAssignMovementType general property.
        /// </summary>
        public static bool gbAssignReservation(ClientInfo oClientInfo,int lReservationPosID,int lWarehouseID,int lMainVariantID,string sVariantXML,decimal cMaxBaseQuantity,bool bIsSubQuantity, bool bNoUpdateReservationPos,int lMovementType)
        {
            // An empty sDirectIDs makes the main overload ask StockFunctions.gsGetPossibleIDs for
            // candidate stock IDs.
            return gbAssignReservation(oClientInfo, lReservationPosID, lWarehouseID, lMainVariantID, sVariantXML, cMaxBaseQuantity, bIsSubQuantity, bNoUpdateReservationPos, lMovementType, "");
        }

		/// <summary>
		/// Assigns reserved base quantity of a position to stock warehouse rows inside one database
		/// transaction. With no variant XML, there is one assignment for lMainVariantID (0 meaning
		/// the whole position), capped by cMaxBaseQuantity. With variant XML, each Variant node
		/// creates or extends an assignment for its VariantID and distributes it. Afterwards the
		/// assigned quantity is pushed to product planning and the transaction is committed. Every
		/// failure after the transaction starts rolls it back and returns false.
		/// </summary>
		public static bool gbAssignReservation(ClientInfo oClientInfo,int lReservationPosID,int lWarehouseID,int lMainVariantID,string sVariantXML,decimal cMaxBaseQuantity,bool bIsSubQuantity, bool bNoUpdateReservationPos,int lMovementType, string sDirectIDs)
		{
            ReservationPosition oReservationPosition;
            oReservationPosition = new ReservationPosition();
            ReservationAssignments oReservationAsignments;

            // The stock row writes in gbSetStockWarehouses run inside this transaction. Because of
            // that, every return path below must end in a rollback or the final commit.
            if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht erzeugt werden"));
				return false;
			}
			
			if (!oReservationPosition.bLoad(oClientInfo,lReservationPosID))
			{
				if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
					return false;
				}
				return false;
			}
			
			// Holds the reserved base quantity of the selected variant, looked up in oVariants
			// under the key "ID" plus its ID, or of the whole position. It stays 0 when the
			// variant ID is not in the collection.
			decimal cOrgReservationQuantity = 0;
			if (lMainVariantID != 0)
			{
                ReservationPosVariant oPosVariant;
                oPosVariant = oReservationPosition.oVariants["ID" + lMainVariantID.ToString()];
				if (oPosVariant != null)
				{
					cOrgReservationQuantity = oPosVariant.oMember.get_cProp("BaseQuantity");
				}
			}
			else
			{
				cOrgReservationQuantity = oReservationPosition.oMember.get_cProp("BaseQuantity");
			}
			
			int lProductID;
			lProductID = oReservationPosition.oMember.get_lProp("ProductID");
			
			// Branch without variant XML: a single assignment for the position, or for the given
			// main variant.
			if (Sys.Data.Extensions.bIsNullOrEmpty(sVariantXML))
			{
				// ohne Varianten ( 1 Variante / keine Varianten )
				decimal cAssignedDefaultVariant;
				// cAssignedDefaultVariant is what is already assigned. The distribution below only
				// requests the difference to the cap.
				if (lMainVariantID == 0) cAssignedDefaultVariant = oReservationPosition.cQuantityAssigned(oClientInfo);
				else
				{
                    ReservationPosVariant oResPosVariant;
                    oResPosVariant = oReservationPosition.oVariants["ID" + lMainVariantID.ToString()];
					// An unknown variant ID cancels the assignment and rolls back the transaction.
					if (oResPosVariant == null)
					{
						oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Reservierungsposition"));
						if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
						{
							oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
							return false;
						}
						return false;
					}
					cAssignedDefaultVariant = oResPosVariant.cQuantityAssigned(oClientInfo);
				}
				
				// A cap of 0 means "assign the full reservation". Example: reserved 10 and already
				// assigned 4 gives a cap of 10, and the distribution below asks for 10 - 4 = 6.
				if (cMaxBaseQuantity == 0) cMaxBaseQuantity = cOrgReservationQuantity;

				// When the position may be updated, a cap above the reserved quantity enlarges the
				// reservation. This works for the whole position only; a variant reservation is
				// refused with an error instead.
				if (!bNoUpdateReservationPos)
				{
					if (cMaxBaseQuantity > cOrgReservationQuantity)
					{
						if (lMainVariantID == 0)
						{
							//cMaxBaseQuantity umrechnen, falls abweichende Mengeneinheit angegeben
							decimal cConvertedQuantity = 0;
							// The position stores Quantity in its own Unit, so the cap is
							// converted back from base unit before being written.
							BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo,
								cMaxBaseQuantity,oReservationPosition.oMember.get_sProp("Unit"),oReservationPosition.oMember.get_lProp("ProductID"),
								ref cConvertedQuantity);
							oReservationPosition.oMember.set_Prop("Quantity",cConvertedQuantity);
							if (!oReservationPosition.bSave(oClientInfo))
							{
								if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
								{
									oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
									return false;
								}
								return false;
							}
						}
						else
						{
							// reservierte Variante muss erst geändert werden
							oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die reservierte Varianten muss erst geändert werden"));
							if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
							{
								oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
								return false;
							}
							return false;
						}
					}
				}
				else
				{
					// Without updates, the cap is clipped to the reservation. Example: reserved 10
					// and requested 15 gives a cap of 10.
					if (cMaxBaseQuantity > cOrgReservationQuantity) cMaxBaseQuantity = cOrgReservationQuantity;
				}
				
				oReservationAsignments = new ReservationAssignments();
				
				// Zuordnung erstellen falls noch nicht vorhanden
				if (oReservationAsignments.bLoad(oClientInfo,lReservationPosID,lMainVariantID))
				{
					oReservationAsignments.oMember.set_Prop("BaseQuantity",cMaxBaseQuantity);
					if (!oReservationAsignments.bSave(oClientInfo))
					{
						if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
						{
							oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
							return false;
						}
						return false;
					}
				}
				else
				{
					oReservationAsignments.oMember.set_Prop("ReservationPosID",lReservationPosID);
					oReservationAsignments.oMember.set_Prop("BaseQuantity",cMaxBaseQuantity);
					oReservationAsignments.oMember.set_Prop("VariantID",lMainVariantID);
					if (!oReservationAsignments.bInsert(oClientInfo))
					{
						if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
						{
							oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
							return false;
						}
						return false;
					}
				}
				
				string sPossibleIDs;
				// Candidates from gsGetPossibleIDs are requested for the missing amount only. A
				// caller-supplied sDirectIDs string is used unchanged instead.
				if (Sys.Data.Extensions.bIsNullOrEmpty(sDirectIDs))
					sPossibleIDs = StockFunctions.gsGetPossibleIDs(oClientInfo,lProductID,lMainVariantID,lWarehouseID,lMovementType,cMaxBaseQuantity - cAssignedDefaultVariant);
				else
					sPossibleIDs = sDirectIDs;
				
				// neue Zuordnung durchführen
				if (cMaxBaseQuantity - cAssignedDefaultVariant > 0)
				{
					if (!gbSetStockWarehouses(oClientInfo,oReservationAsignments,
					    sPossibleIDs,
					    cMaxBaseQuantity - cAssignedDefaultVariant,lMainVariantID,lWarehouseID,lMovementType))
					{
						if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
						{
							oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
							return false;
						}
						return false;
					}
				}
			}
			else
			{
				// mit Varianten( 2 )
				dorrador.Sys.Xml.XmlDocument oXmlDoc = new dorrador.Sys.Xml.XmlDocument();
				
				// An XML string that does not parse is reported together with its text on a new
				// line, and the transaction is rolled back.
				if (!oXmlDoc.loadXML(sVariantXML))
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Reservierungszuordnung: Variantenaufteilung ist ungültig") + dorrador.Sys.Tools.StringFunctions.vbCrLf() + sVariantXML);
					if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
					{
						oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
						return false;
					}
					return false;
				}
				
				// The cap defaults to the reserved quantity as in the other branch. Inside the
				// loop it may be replaced per node with a variant-specific value.
				if (cMaxBaseQuantity == 0) cMaxBaseQuantity = cOrgReservationQuantity;
				decimal cMaxBaseQuantityOrigin = cMaxBaseQuantity;
				// Remembers the caller's main variant, so that a node whose variant has no
				// MainVariantID of its own falls back to it.
				int lDefaultMainVariantID = lMainVariantID;
				
				// The XPath selects Variant elements at any depth below the root, and they are
				// handled in document order. A cap or assigned sum read for one node can carry
				// into the next node only where the code does not overwrite it.
				foreach (dorrador.Sys.Xml.XmlNode oVariantNode in oXmlDoc.selectNodes("//*/Variant"))
				{
					decimal cQuantity;
					cQuantity = dorrador.Sys.Tools.DataTypeFunctions.gcCCur(oVariantNode.selectSingleNode("Quantity").text);
					int lVariantID;
					lVariantID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oVariantNode.selectSingleNode("VariantID").text);
					string sIdentGroupValue;
					sIdentGroupValue = oVariantNode.selectSingleNode("IdentGroups").text;
					decimal cAssignedDefaultVariant;
					
					// VariantID 0 stands for the quantity without a variant. Its already-assigned
					// sum covers every stock row of the position for the product, whatever variant
					// those rows carry. The cap is not re-read for such a node and keeps its
					// current value.
					if (lVariantID == 0)
					{
						// Basismenge
						lMainVariantID = 0;
						
						cAssignedDefaultVariant = DataMethods.gcGetDBValue(oClientInfo, "sum(tdStockReservationAssignStocks.BaseQuantity) as ReservationQuantity",
							"tdStockReservationPosAssignments" +
							" inner join tdStockReservationAssignStocks " +
							" on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID" +
							" inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID ",
							 "tdStockReservationPositions.ReservationPosID=" + lReservationPosID.ToString() + " AND tdStockReservationPositions.ProductID=" + lProductID.ToString());
					}
					else
					{
						// For a real variant, the already-assigned sum is restricted to stock rows
						// whose variant belongs to the same main variant. If the variant has no
						// main variant, the caller's lMainVariantID is used for that filter.
						lMainVariantID = DataMethods.glGetDBValue(oClientInfo, "MainVariantID", "tdProductVariants","VariantID=" + lVariantID.ToString());
						// The cap is stored under the main variant, or under the variant itself when it has none.
						int lCapVariantID = lMainVariantID != 0 ? lMainVariantID : lVariantID;
						
						if (lMainVariantID == 0) lMainVariantID = lDefaultMainVariantID;
						
						cAssignedDefaultVariant = DataMethods.gcGetDBValue(oClientInfo, "sum(tdStockReservationAssignStocks.BaseQuantity) as ReservationQuantity",
							"tdStockReservationPosAssignments" +
							" inner join tdStockReservationAssignStocks " +
							" on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID" +
							" inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID " +
							" inner join tdProductVariants on tdProductVariants.VariantID = tdStockReservationAssignStocks.VariantID",
							"tdStockReservationPositions.ReservationPosID=" + lReservationPosID.ToString() + " AND tdStockReservationPositions.ProductID=" + lProductID.ToString() + " AND tdProductVariants.MainVariantID = " + lMainVariantID.ToString());
						
						// Max-Menge ermitteln
						if (DataMethods.gbDBExists(oClientInfo, "BaseQuantity", "tdStockReservationPositionVariants", "ReservationPosID = " + lReservationPosID.ToString() + " AND MainVariantID = " + lCapVariantID.ToString()))
							cMaxBaseQuantity = DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdStockReservationPositionVariants", "ReservationPosID = " + lReservationPosID.ToString() + " AND MainVariantID = " + lCapVariantID.ToString());
						else if (DataMethods.gbDBExists(oClientInfo, "BaseQuantity", "tdStockReservationPosAssignments", "ReservationPosID = " + lReservationPosID.ToString() + " AND VariantID = " + lVariantID.ToString()))
							cMaxBaseQuantity = DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdStockReservationPosAssignments", "ReservationPosID = " + lReservationPosID.ToString() + " AND VariantID = " + lVariantID.ToString());
						else if (DataMethods.gbDBExists(oClientInfo, "BaseQuantity", "tdStockReservationPositions", "ReservationPosID = " + lReservationPosID.ToString() + " AND ProductID = " + lProductID.ToString()))
							cMaxBaseQuantity = DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdStockReservationPositions", "ReservationPosID = " + lReservationPosID.ToString() + " AND ProductID = " + lProductID.ToString());
					}
					
					// The node quantity is clipped so that already assigned plus new does not
					// exceed the cap. Example: cap 10, assigned 7 and node quantity 5 give a new
					// quantity of 3.
					if (cQuantity + cAssignedDefaultVariant > cMaxBaseQuantity) cQuantity = cMaxBaseQuantity - cAssignedDefaultVariant;

					decimal cAssignedQuantity;
					// This sum counts only stock rows for this exact VariantID. It is later
					// subtracted from the assignment's BaseQuantity to get the amount still to
					// place on stock rows.
					cAssignedQuantity = DataMethods.gcGetDBValue(oClientInfo, "sum(tdStockReservationAssignStocks.BaseQuantity) as ReservationQuantity",
						"tdStockReservationPosAssignments" +
						" inner join tdStockReservationAssignStocks " +
						" on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID" +
						" inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID ",
						"tdStockReservationPositions.ReservationPosID=" + lReservationPosID.ToString() + " AND tdStockReservationPositions.ProductID=" + lProductID.ToString() + " AND tdStockReservationAssignStocks.VariantID = " + lVariantID.ToString());
					
					// Zuordnung erstellen falls noch nicht vorhanden
					oReservationAsignments = new ReservationAssignments();
					// An existing assignment is only changed in sub-quantity mode while its
					// BaseQuantity is below the cap; otherwise it keeps its quantity. Example:
					// existing 4 with node quantity 3 becomes 7.
					if (oReservationAsignments.bLoad(oClientInfo,lReservationPosID,lVariantID))
					{
						if (bIsSubQuantity && oReservationAsignments.oMember.get_cProp("BaseQuantity") < cMaxBaseQuantity)
						{
							// einfach zum vorhandenen Dazurechnen (Mengenaufteilung)
							oReservationAsignments.oMember.set_Prop("BaseQuantity",oReservationAsignments.oMember.get_cProp("BaseQuantity") + cQuantity);
							
							// IdentGroups hinzufügen
							if (Sys.Data.Extensions.bIsNotNullOrEmpty(oReservationAsignments.oMember.get_sProp("IdentGroups")) && Sys.Data.Extensions.bIsNotNullOrEmpty(sIdentGroupValue))
								oReservationAsignments.oMember.set_Prop("IdentGroups",oReservationAsignments.oMember.get_sProp("IdentGroups") + ";" + sIdentGroupValue);
							else
								oReservationAsignments.oMember.set_Prop("IdentGroups",sIdentGroupValue);

							if (!oReservationAsignments.bSave(oClientInfo))
							{
								if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
								{
									oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
									return false;
								}
								return false;
							}
						}
					}
					else
					{
						// A new assignment takes the clipped node quantity and the node's ident
						// groups, and gbSetStockWarehouses uses those groups to count serial
						// numbers.
						oReservationAsignments.oMember.set_Prop("ReservationPosID",lReservationPosID);
						oReservationAsignments.oMember.set_Prop("BaseQuantity",cQuantity);
						oReservationAsignments.oMember.set_Prop("VariantID",lVariantID);
						oReservationAsignments.oMember.set_Prop("IdentGroups",sIdentGroupValue);
						
						if (!oReservationAsignments.bInsert(oClientInfo))
						{
							if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
							{
								oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
								return false;
							}
							return false;
						}
					}
					
					// neue Zuordnung durchführen
					if ((oReservationAsignments.oMember.get_cProp("BaseQuantity") - cAssignedQuantity > 0) || (!bIsSubQuantity))
					{
						string sPossibleIDs;
						if (Sys.Data.Extensions.bIsNullOrEmpty(sDirectIDs))
							sPossibleIDs = StockFunctions.gsGetPossibleIDs(oClientInfo,lProductID,lVariantID,lWarehouseID,lMovementType,oReservationAsignments.oMember.get_cProp("BaseQuantity") - cAssignedQuantity);
						else
							sPossibleIDs = sDirectIDs;
						
						// The return value of this call is not checked, so the loop goes on with
						// the next node either way.
						gbSetStockWarehouses(oClientInfo,oReservationAsignments,
						    sPossibleIDs,
						    oReservationAsignments.oMember.get_cProp("BaseQuantity") - cAssignedQuantity,lVariantID,lWarehouseID,lMovementType);
					}
					// Recomputes the assignment's totals from its stock rows after each node, so
					// the next node's database sums include what was just written.
					oReservationAsignments.bRefreshAssignmentFromAssignmentStocks(oClientInfo);
				}
			}
			
			// Runs for both branches and pushes the position's assigned quantity into product
			// planning. Its failure rolls back every assignment written above.
			if (!oReservationPosition.bSetAssignedQuantityToProductPlannung(oClientInfo))
			{
				if (!oClientInfo.oDataConn.gbRollbackTrans(oClientInfo))
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht zurückgesetzt werden"));
					return false;
				}
				return false;
			}
			
			// Only this commit makes the assignment and stock row changes durable. If it fails, an
			// error is added and false returned.
			if (!oClientInfo.oDataConn.gbCommitTrans(oClientInfo))
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Transaktion konnte nicht beendet werden"));
				return false;
			}
			
			return true;
		}

		/// <summary>
		/// Removes every assignment of a position together with its dependent rows, and always
		/// returns true. The two child tables are cleared first, because their rows are found
		/// through a join on tdStockReservationPosAssignments. Once the assignments are deleted,
		/// those joins would match nothing and the child rows would remain.
		/// </summary>
		public static bool gbDeleteAllAssignments(ClientInfo oClientInfo,int lReservationPosID)
		{
			// The "table FROM table inner join" form deletes rows of the first table that match
			// the join, so the ReservationPosID filter applies through the assignment table.
			DataMethods2.glDBDelete(oClientInfo, "tdStockReservationAssignStocks FROM " +
				" tdStockReservationAssignStocks" +
				" inner join tdStockReservationPosAssignments " +
				" on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID" , "ReservationPosID=" + lReservationPosID.ToString());
			
			DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPosAssignIdents FROM " +
				" tdStockReservationPosAssignIdents" +
				" inner join tdStockReservationPosAssignments " +
				" on tdStockReservationPosAssignIdents.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID" , "ReservationPosID=" + lReservationPosID.ToString());
			
			// The assignments themselves go last, once no child rows refer to them any more.
			DataMethods2.glDBDelete(oClientInfo, "tdStockReservationPosAssignments", "ReservationPosID=" + lReservationPosID.ToString());
			return true;
		}

		/// <summary>
		/// Lowers the assigned base quantity of a position by cRemoveQuantity, taking from each
		/// stock row at most its unbooked part, BaseQuantity - QuantityRemoved. cRemoveQuantity is
		/// used as a base quantity as given. Any exception makes it return false without an error
		/// message.
		/// </summary>
		public static bool gbRemoveAssignments(ClientInfo oClientInfo,ReservationPosition oReservationPos,decimal cRemoveQuantity)
		{
			try
			{
			    Recordset rsDBRecordsetTarget;
			    Recordset rsDBRecordset;
                ReservationAssignments oReservationPosAssignments;
                
                decimal cRemoveBaseQuantity;
				decimal cSubQuantity;
				decimal cAvalibleQuantity;
				
				// prüfen ob wir Varianten angeklicht haben da muss eine eigene Abteilung her
				int lReservationPosID = oReservationPos.oMember.get_lProp("ReservationPosID");
				
				// Products with a dimension row, meaning a variant split, are refused, since this
				// routine does not pick variants.
				if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductDimensions", "ProductID=" + oReservationPos.oMember.get_lProp("ProductID").ToString()))
				{
					oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Reservierungsmenge kann nicht geändert werden, da eine Variantenaufteilung vorhanden ist."));
					return false;
				}
				
				cRemoveBaseQuantity = cRemoveQuantity;
				
				// Assignments are read in the order the query returns them.
				rsDBRecordsetTarget = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationPosAssignments","ReservationPosID=" + lReservationPosID.ToString());
				
				while (!rsDBRecordsetTarget.EOF)
				{
					// Once nothing is left to remove, the method returns true before loading the
					// next assignment.
					if (cRemoveBaseQuantity <= 0) return true;
					
					oReservationPosAssignments = new ReservationAssignments();
					oReservationPosAssignments.bLoad(oClientInfo,rsDBRecordsetTarget);
					
					cAvalibleQuantity = oReservationPosAssignments.oMember.get_cProp("BaseQuantity");
					
					cSubQuantity = cRemoveBaseQuantity;
					
					rsDBRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockReservationAssignStocks","ReservationPosAssignID=" + rsDBRecordsetTarget.get_Item("ReservationPosAssignID").lValue.ToString());
					
					// Example: removing 5 from stock rows with free amounts 3 and 4 lowers the
					// first by 3 and the second by 2. A row with nothing free is skipped.
					while (!rsDBRecordset.EOF && (cSubQuantity > 0))
					{
						decimal cPossible = rsDBRecordset.get_Item("BaseQuantity").cValue - rsDBRecordset.get_Item("QuantityRemoved").cValue;
						decimal cAssignQuant;
						if (cPossible > cSubQuantity)  cAssignQuant = cSubQuantity; else cAssignQuant = cPossible;
						
						if (cPossible > 0)
						{
							DataMethods2.glDBUpdate(oClientInfo, "tdStockReservationAssignStocks","BaseQuantity=BaseQuantity - " + DataTypeFunctions.Str(cAssignQuant),
						                        "StockWarehouseID=" + rsDBRecordset.get_Item("StockWarehouseID").lValue.ToString() + " and ReservationPosAssignID=" + rsDBRecordset.get_Item("ReservationPosAssignID").lValue.ToString());
							
							cSubQuantity -= cAssignQuant;
						}
						rsDBRecordset.MoveNext();
					}
					
					// Refreshes the assignment's totals from the reduced stock rows.
					oReservationPosAssignments.bRefreshAssignmentFromAssignmentStocks(oClientInfo);
					
					// Setting the remainder to 0 ends the work after the first assignment. The
					// next loop pass returns true, even if that assignment could not absorb the
					// whole amount.
					cRemoveBaseQuantity = 0;
					rsDBRecordsetTarget.MoveNext();
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Returns the open assigned base quantity of a product: the sum of BaseQuantity minus
		/// QuantityRemoved over stock rows of reservations that are saved (SavedMode -1) and not
		/// completed. It returns 0 when UseReservation is off or on any exception, which is also
		/// reported. Headers from mlCreateNewReservation start with SavedMode 0, so they are not
		/// counted until saved.
		/// </summary>
		public static decimal gcAssignedQuantity(ClientInfo oClientInfo,int lProductID, int lMainVariantID, int lRelReferenceEntityID,int lRelReferenceID, bool bNoCountBlockedWarehouses, bool bAllDivisions)
		{
			try
			{
				bool bUseReservation;
				bUseReservation = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo,"UseReservation",false);
				
				if (!bUseReservation)
					return 0;
				
				string sQuantityField;
				sQuantityField = "sum(tdStockReservationAssignStocks.BaseQuantity) - sum(isnull(tdStockReservationAssignStocks.QuantityRemoved,0))";

				string sClause;
				
				// gebuchte Mengen pro Lagerplatz von Variante bestimmen 
				string sTableList;
				// The NOLOCK hints read without shared locks, so the total may include changes
				// that are not yet committed.
				sTableList = "tdStockReservations WITH (NOLOCK)";
				sTableList = sTableList + " inner join tdStockReservationPositions WITH (NOLOCK) on tdStockReservations.ReservationID = tdStockReservationPositions.ReservationID";
				sTableList = sTableList + " INNER JOIN tdStockReservationPosAssignments WITH (NOLOCK) ON tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID";
				// The variant table is joined only when a main variant filter is requested,
				// because the clause needs its MainVariantID column.
				if (lMainVariantID != 0) sTableList = sTableList + " inner join tdProductVariants WITH (NOLOCK) on tdStockReservationPosAssignments.VariantID = tdProductVariants.VariantID";
				sTableList = sTableList + " LEFT JOIN tdStockReservationAssignStocks WITH (NOLOCK) on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID";
				// The warehouse tables are joined only when the blocked filter or the division
				// filter needs their columns.
				if (bNoCountBlockedWarehouses || !bAllDivisions)
				{
					sTableList = sTableList + " LEFT JOIN tdStockWarehouses WITH (NOLOCK) on tdStockWarehouses.StockWarehouseID = tdStockReservationAssignStocks.StockWarehouseID";
					sTableList = sTableList + " LEFT JOIN tdWarehouses WITH (NOLOCK) on tdStockWarehouses.WarehouseID = tdWarehouses.WarehouseID";
					sTableList = sTableList + " LEFT JOIN tdWarehouseTypes WITH (NOLOCK) on tdWarehouseTypes.WarehouseTypeID = tdWarehouses.WarehouseType";
				}
				
				sClause = "IsCompleted=0";
				sClause = sClause + " and SavedMode = -1";
				sClause = sClause + " AND tdStockReservationPositions.ProductID=" + lProductID.ToString();
				if (lMainVariantID != 0) sClause = sClause + " AND MainVariantID=" + lMainVariantID.ToString();
				
				// The related-reference filter applies only for a non-zero lRelReferenceID. It
				// then also requires the matching entity ID.
				if (lRelReferenceID != 0)
				{
					sClause = sClause + " AND RelReferenceEntityID=" + lRelReferenceEntityID.ToString();
					sClause = sClause + " AND RelReferenceID=" + lRelReferenceID.ToString();
				}

				if (bNoCountBlockedWarehouses) sClause = sClause + " and Blocked = 0";
				// A warehouse passes the division filter when it, or the warehouse named in its
				// MainParentID, is linked to the client's current division.
				if (!bAllDivisions) sClause = DataTools.gsClauseAnd(sClause, " ( EXISTS( SELECT * FROM tdWarehouseDivisions wd1 WITH (NOLOCK)  WHERE wd1.WarehouseID=tdWarehouses.WarehouseID    AND wd1.DivisionID=" + 
				    oClientInfo.oClientProperties.lDivisionNr.ToString() + ")  OR EXISTS( SELECT * FROM tdWarehouseDivisions wd2 WITH (NOLOCK)  WHERE wd2.WarehouseID=tdWarehouses.MainParentID    " +
				    " AND wd2.DivisionID=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + ")) ");

				return DataMethods.gcGetDBValue(oClientInfo, sQuantityField, sTableList, sClause);

			}
			catch (Exception Exc)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Unerwarteter Fehler bei der Bestimmung zugeordneten Menge:")  + Exc.Message);
				return 0;
			}
		}

		/// <summary>
		/// Same open-assigned total as above, filtered by exact variant, main variant or warehouse
		/// instead. Each filter applies only for a non-zero argument. Blocked warehouses and
		/// divisions are not considered here.
		/// </summary>
		public static decimal gcAssignedQuantity(ClientInfo oClientInfo, int lProductID, int lVariantID, int lMainVariantID, int lWarehouseID)
		{
			try
			{
				bool bUseReservation;
				bUseReservation = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo,"UseReservation",false);
				
				if (!bUseReservation) return 0;
				
				string sQuantityField;
				sQuantityField = "sum(tdStockReservationAssignStocks.BaseQuantity) - sum(isnull(tdStockReservationAssignStocks.QuantityRemoved,0))";

				string sClause;
				
				string sTableList;
				sTableList = "tdStockReservations WITH (NOLOCK)";
				sTableList = sTableList + " inner join tdStockReservationPositions WITH (NOLOCK) on tdStockReservations.ReservationID = tdStockReservationPositions.ReservationID";
				sTableList = sTableList + " INNER JOIN tdStockReservationPosAssignments WITH (NOLOCK) ON tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID";
				if (lMainVariantID != 0) sTableList = sTableList + " inner join tdProductVariants WITH (NOLOCK) on tdStockReservationPosAssignments.VariantID = tdProductVariants.VariantID";
				sTableList = sTableList + " LEFT JOIN tdStockReservationAssignStocks WITH (NOLOCK) on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID";
				
				sClause = "IsCompleted=0";
				sClause = sClause + " and SavedMode = -1";
				sClause = sClause + " AND tdStockReservationPositions.ProductID=" + lProductID.ToString();
				if (lVariantID != 0) sClause = Sys.Data.Extensions.gsClauseAnd(sClause, "tdStockReservationPosAssignments.VariantID=" + lVariantID.ToString());
				if (lMainVariantID != 0) sClause = Sys.Data.Extensions.gsClauseAnd(sClause, "MainVariantID=" + lMainVariantID.ToString());
				
				// The warehouse table is joined only for this filter. Because the WHERE clause
				// tests its WarehouseID, stock rows without a warehouse match drop out.
				if (lWarehouseID != 0)
				{
					sTableList = sTableList + " LEFT JOIN tdStockWarehouses WITH (NOLOCK) on tdStockWarehouses.StockWarehouseID = tdStockReservationAssignStocks.StockWarehouseID";
					sClause = Sys.Data.Extensions.gsClauseAnd(sClause, "tdStockWarehouses.WarehouseID=" + lWarehouseID.ToString());
				}

				return DataMethods.gcGetDBValue(oClientInfo, sQuantityField, sTableList, sClause);
			}
			catch (Exception Exc)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Unerwarteter Fehler bei der Bestimmung zugeordneten Menge:") + Exc.Message);
				return 0;
			}
		}

		/// <summary>
		/// Returns the reserved but not yet removed base quantity: reserved minus removed. Both
		/// sums run on the same open, saved reservations. Example: positions reserving 20 with 8
		/// already removed return 12. It returns 0 when UseReservation is off or on any exception.
		/// </summary>
		public static decimal gcReservationQuantity(ClientInfo oClientInfo,int lProductID, int lMainVariantID, int lRelReferenceEntityID,int lRelReferenceID, bool bAllDivisions)
		{
			try
			{
				bool bUseReservation;
				bUseReservation = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo,"UseReservation",false);
				
				if (!bUseReservation) return 0;
				
				string sQuantityField;
				// With a main variant, the reserved amount comes from the position-variant rows of
				// that main variant instead of the whole positions.
				if (lMainVariantID == 0)
					sQuantityField = "sum(tdStockReservationPositions.BaseQuantity) ";
				else
					sQuantityField = "sum(tdStockReservationPositionVariants.BaseQuantity) ";

				string sClause;
				
				string sTableList;
				sTableList = "tdStockReservations WITH (NOLOCK)";
				sTableList = sTableList + " inner join tdStockReservationPositions WITH (NOLOCK) on tdStockReservations.ReservationID = tdStockReservationPositions.ReservationID";
				sTableList = sTableList + " left JOIN tdStockReservationPosAssignments WITH (NOLOCK) ON tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID";
				if (lMainVariantID != 0)
				{
					sTableList = sTableList + " left join tdProductVariants WITH (NOLOCK) on tdStockReservationPosAssignments.VariantID = tdProductVariants.VariantID and tdProductVariants.MainVariantID=" + lMainVariantID.ToString();
					sTableList = sTableList + " inner join tdStockReservationPositionVariants WITH (NOLOCK) on tdStockReservationPositions.ReservationPosID = tdStockReservationPositionVariants.ReservationPosID";
				}
				
				sClause = "IsCompleted=0";
				sClause = sClause + " and SavedMode = -1";
				sClause = sClause + " AND tdStockReservationPositions.ProductID=" + lProductID.ToString();
				if (lMainVariantID != 0) sClause = sClause + " AND tdStockReservationPositionVariants.MainVariantID=" + lMainVariantID.ToString();
				
				if (lRelReferenceID != 0)
				{
					sClause = sClause + " AND RelReferenceEntityID=" + lRelReferenceEntityID.ToString();
					sClause = sClause + " AND RelReferenceID=" + lRelReferenceID.ToString();
				}

				// The division filter uses the header's DivisionNr, not warehouse links as in
				// gcAssignedQuantity.
				if (!bAllDivisions)  sClause = sClause + " and tdStockReservations.DivisionNr = " + oClientInfo.oClientProperties.lDivisionNr.ToString();
				
				decimal cResQuant;
				cResQuant = DataMethods.gcGetDBValue(oClientInfo, sQuantityField, sTableList, sClause);
				
				sQuantityField = "sum(isnull(tdStockReservationAssignStocks.QuantityRemoved,0))";

				// The second query reuses the table list and clause and joins the stock rows only
				// to sum QuantityRemoved.
				sTableList = sTableList + " LEFT JOIN tdStockReservationAssignStocks WITH (NOLOCK) on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID";
				decimal cMvQuant;
				cMvQuant = DataMethods.gcGetDBValue(oClientInfo, sQuantityField, sTableList, sClause);
				return cResQuant - cMvQuant;
			}
			catch (Exception Exc)
			{
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Unerwarteter Fehler bei der Bestimmung reservierten Menge:")  + Exc.Message);
				return 0;
			}
		}



		/// <summary>
		/// Updates a position after a stock movement. It reopens the position when base quantity is
		/// still open and refreshes needed and assigned quantity in product planning. It does not
		/// set the completed flag when nothing is open. Any exception returns false.
		/// </summary>
		public static bool gbUpdateReservationAfterMovement(ClientInfo oclientinfo,int lReservationPosID)
		{
			try
			{
                ReservationPosition oReservationPos;
				oReservationPos = new ReservationPosition();
				if (!oReservationPos.bLoad(oclientinfo,lReservationPosID)) return false;
				
				decimal cOpenBaseQuantity;
				// Example: BaseQuantity 10 with 6 removed leaves 4 open, so the completed flag is
				// cleared.
				cOpenBaseQuantity = oReservationPos.oMember.get_cProp("BaseQuantity" ) - oReservationPos.cQuantityRemoved(oclientinfo);
				if (cOpenBaseQuantity > 0) oReservationPos.bSetCompletedFlag(oclientinfo,false);
				
				if (!oReservationPos.bSetNeededQuantityToProductPlannung(oclientinfo)) return false;
				if (!oReservationPos.bSetAssignedQuantityToProductPlannung(oclientinfo)) return false;
				
				return true;
			}
			catch
			{
				return false;
			}
		}


		/// <summary>
		/// Inserts a new reservation header and returns its ID, or 0 when glDBExecute returns 0.
		/// The ID comes from RecordID before the insert. The header gets SavedMode 0, the current
		/// user's initials and the client's division. glInsertProduct's lookup matches exactly
		/// these values.
		/// </summary>
		private static int mlCreateNewReservation(ClientInfo oclientinfo, int lAddressID,int lShowReferenceID,int lShowReferenceEntityID)
		{
            string sSQL;

            int lReservationID = RecordID.glGetNextRecordID(oclientinfo, "tdStockReservations");
			sSQL = "INSERT tdStockReservations(ReservationID,SavedMode,UserInitials,AddressID,DivisionNr,ShowReferenceID,ShowReferenceEntityID) VALUES($1$,0,$2$,$3$,$4$,$5$,$6$)";
			sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", lReservationID);
			// Only the user initials are text and go through gsStr2Sql. The other placeholders
			// take numeric values.
			sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser));
			sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$3$", lAddressID);
			sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$4$", oclientinfo.oClientProperties.lDivisionNr);
			sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$5$", lShowReferenceID);
			sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$6$", lShowReferenceEntityID);
			
			if (DataMethods2.glDBExecute(oclientinfo, sSQL) == 0) return 0; else return lReservationID;
		}

		/// <summary>
		/// Inserts a reservation position and returns its new ReservationPosID from the object
		/// after bInsert, or 0. ReservationUntil and DeliveryDate start as today;
		/// glCreateSalesOrderPosReservation later replaces the delivery date.
		/// </summary>
		private static int mlInsertReservationPos(ClientInfo oclientinfo, int lReservationID, int lProductID,  string sVariantXML,int lReferenceID,int lReferenceEntityID)
		{
            ReservationPosition oReservationPosition;
            oReservationPosition = new ReservationPosition();
			oReservationPosition.oMember.set_Prop("ReservationID",lReservationID);
			oReservationPosition.oMember.set_Prop("ProductID",lProductID);
			oReservationPosition.oMember.set_Prop("VariantInfo",sVariantXML);
			oReservationPosition.oMember.set_Prop("ReservationUntil",System.DateTime.Today);
			oReservationPosition.oMember.set_Prop("DeliveryDate",System.DateTime.Today);
			
			// With no reference given, the position takes over the header's show reference. If the
			// header row is missing, the relation fields stay unset.
			if (lReferenceID == 0)
			{
				// Daten aus dem Stamm holen
                Recordset oRSReservation;
				oRSReservation = DataMethods.grsGetDBRecordset(oclientinfo,"*", "tdStockReservations", "ReservationID=" + lReservationID.ToString());
				if (!oRSReservation.EOF)
				{
					oReservationPosition.oMember.set_Prop("RelReferenceID",oRSReservation.get_Item("ShowReferenceID").lValue);
					oReservationPosition.oMember.set_Prop("RelReferenceEntityID",oRSReservation.get_Item("ShowReferenceEntityID").lValue);
				}
			}
			else
			{
				oReservationPosition.oMember.set_Prop("RelReferenceID",lReferenceID);
				oReservationPosition.oMember.set_Prop("RelReferenceEntityID",lReferenceEntityID);
			}
			
			if (oReservationPosition.bInsert(oclientinfo)) return oReservationPosition.oMember.get_lProp("ReservationPosID"); else return 0;
		}
		
		/// <summary>
		/// Passes movement type 0, so the general property decides which lock exclusions apply.
		/// </summary>
		public static bool gbSetStockWarehouses(ClientInfo oClientInfo,ReservationAssignments oReservationAssignments,string sPossibleIDs,decimal cQuantityToAssign,int lVariantID,int lWarehouseID)
		{
			return gbSetStockWarehouses(oClientInfo,oReservationAssignments,sPossibleIDs,cQuantityToAssign,lVariantID,lWarehouseID,0);
		}
		/// <summary>
		/// Places up to cQuantityToAssign base units of an assignment on stock warehouse rows. The
		/// candidate list is walked in order, and each row gets as much as it has free. It returns
		/// true for 0 and false for a negative amount. Otherwise it returns true even when
		/// candidates run out with quantity still left. QuantityAssigned is updated on the object
		/// only; this method does not save it.
		/// </summary>
		public static bool gbSetStockWarehouses(ClientInfo oClientInfo, ReservationAssignments oReservationAssignments, string sPossibleIDs, decimal cQuantityToAssign, int lVariantID, int lWarehouseID, int lMovementType)
		{
			if (cQuantityToAssign == 0) return true;
			if (cQuantityToAssign < 0) return false;
			
			decimal cQuantityLeft = cQuantityToAssign;
			ReservationPosition oResPos;
			oResPos = new ReservationPosition();
			
			// A movement type of 0 falls back to the ReservationAssignMovementType general
			// property. If that is 0 as well, the exclusion string stays empty.
			if (lMovementType == 0) lMovementType = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo,"ReservationAssignMovementType");
			
			string sLockAllowedMovement;
			if (lMovementType != 0)
			{
                Recordset oRsStockMovementTypesCache;
				oRsStockMovementTypesCache = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdStockMovementTypes", "MovementID=" + lMovementType.ToString());
				// MovementExclusion of the movement type is passed to every lock check below.
				sLockAllowedMovement = oRsStockMovementTypesCache.get_Fields("MovementExclusion").sValue;
				oRsStockMovementTypesCache.Close();
			}
			else
			{
				sLockAllowedMovement = "";
			}
			
			string sIdentGroupValue;
			sIdentGroupValue = oReservationAssignments.oMember.get_sProp("IdentGroups");
			// Ident groups may be stored separated by ";", as gbAssignReservation joins them.
			// Commas are needed for the SQL IN list below.
			sIdentGroupValue = Sys.Tools.StringFunctions.Replace(sIdentGroupValue,";",",");
			if (Sys.Data.Extensions.bIsNotNullOrEmpty(sIdentGroupValue))
			{
				// nur numerische Identgruppen in die Abfrage übernehmen
				string[] sIdentGroups = sIdentGroupValue.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
				for (int lIndex = 0; lIndex < sIdentGroups.Length; lIndex++)
					sIdentGroups[lIndex] = DataTypeFunctions.glCInt(sIdentGroups[lIndex].Trim()).ToString();
				sIdentGroupValue = string.Join(",", sIdentGroups);
			}
			
			oResPos.bLoad(oClientInfo,oReservationAssignments.oMember.get_lProp("ReservationPosID"));
			
			// Each ";"-separated entry has the form "StockMainID:value". The first part selects
			// tdStockWarehouses rows, and the second is passed as the last argument of the lock
			// check.
			foreach (string sPossibilty in Sys.Tools.StringFunctions.Split(sPossibleIDs, ";"))
			{
				// Stops as soon as nothing is left to place. An inner break after filling the need
				// lands here.
				if (cQuantityLeft == 0) break;
				
				string[] oPossibleIDs = Sys.Tools.StringFunctions.Split(sPossibilty, ":");
				Recordset oRS;
				oRS = DataMethods.grsGetDBRecordset(oClientInfo,"*","tdStockWarehouses","StockMainID=" + DataTypeFunctions.glCInt(oPossibleIDs[0]).ToString());
				
				while (!oRS.EOF)
				{
					bool bLocked;
					bLocked = StockLock.StockLock.gbLocked(oClientInfo, sLockAllowedMovement,oRS.get_Item("WarehouseID").lValue, DataTypeFunctions.glCInt(oPossibleIDs[1]));
					
					// A row qualifies when it is not locked, holds exactly the requested VariantID
					// and, for a non-zero lWarehouseID, sits in that warehouse.
					if (!bLocked && oRS.get_Item("VariantID").lValue == lVariantID && (lWarehouseID == 0 || oRS.get_Item("WarehouseID").lValue == lWarehouseID))
					{
						decimal cAlreadyAssignQuant;
						decimal cAssignQuant;
						
						// With ident groups, the amount a row can give is the number of its serial
						// numbers in those groups. Without them, it is WarehouseQuantity minus
						// what open assignments of any reservation already hold on that row.
						if (Sys.Data.Extensions.bIsNotNullOrEmpty(sIdentGroupValue))
						{
							// Anzahl der Elemente mit der Identgruppe bestimmen
							int lIdentGroupCount;
							lIdentGroupCount = DataMethods.glGetDBCount(oClientInfo,"tdStockWarehouses" +
							                                       " inner join tdStockSerialNumbers on tdStockWarehouses.StockWarehouseid = tdStockSerialNumbers.StockWarehouseid " +
							                                       "","identgroup in (" + sIdentGroupValue + ") AND tdStockSerialNumbers.StockWarehouseID=" + oRS.get_Item("StockWarehouseID").lValue.ToString());
							cAssignQuant = DataTypeFunctions.gcCCur(lIdentGroupCount);
							
						}
						else
						{
							// prüfen ob für diesen Lagerplatz noch etwas Frei ist
							cAlreadyAssignQuant = DataMethods.gcGetDBValue(oClientInfo,"sum(BaseQuantity-QuantityRemoved)", "tdStockReservationAssignStocks", "StockWarehouseID=" + oRS.get_Item("StockWarehouseID").lValue.ToString() + " AND BaseQuantity>QuantityRemoved");
							// Example: WarehouseQuantity 10 with 7 still held by open assignments
							// leaves 3 to assign.
							cAssignQuant = oRS.get_Item("WarehouseQuantity").cValue - cAlreadyAssignQuant;
						}
						
						// The amount placed is the smaller of the row's free amount and what is
						// left. Example: left 5 with free 3 places 3, leaving 2; a next row with
						// free 4 places 2 and ends the loop.
						if (cAssignQuant > 0)
						{
							// zunächst prüfen ob sich noch nicht schon eine passende Zeile da ist
							string sClauseExist = "ReservationPosAssignID=" + oReservationAssignments.oMember.get_lProp("ReservationPosAssignID").ToString() + " and StockWarehouseID=" + oRS.get_Item("StockWarehouseID").lValue.ToString();
							
							// Rows are keyed by assignment and stock row. An existing pair is
							// topped up instead of inserted, so repeated calls never create
							// duplicate pairs.
							if (!DataMethods.gbDBExists(oClientInfo, "ReservationPosAssignID", "tdStockReservationAssignStocks", sClauseExist))
							{
								// Insert
								string sSqlNew = "INSERT tdStockReservationAssignStocks(ReservationPosAssignID,StockWarehouseID,BaseQuantity,VariantID) VALUES($1$,$2$,$3$,$4$)";
								sSqlNew = Sys.Tools.StringFunctions.Replace(sSqlNew, "$1$", oReservationAssignments.oMember.get_lProp("ReservationPosAssignID"));
								sSqlNew = Sys.Tools.StringFunctions.Replace(sSqlNew, "$2$", oRS.get_Item("StockWarehouseID").lValue);
								if (cAssignQuant > cQuantityLeft)
								{
									sSqlNew = Sys.Tools.StringFunctions.Replace(sSqlNew, "$3$", DataTypeFunctions.Str(cQuantityLeft));
									oReservationAssignments.oMember.set_Prop("QuantityAssigned",oReservationAssignments.oMember.get_cProp("QuantityAssigned") + cQuantityLeft);
									cQuantityLeft = 0;
								}
								else
								{
									sSqlNew = Sys.Tools.StringFunctions.Replace(sSqlNew, "$3$", DataTypeFunctions.Str(cAssignQuant));
									oReservationAssignments.oMember.set_Prop("QuantityAssigned",oReservationAssignments.oMember.get_cProp("QuantityAssigned") + cAssignQuant);
									cQuantityLeft -= cAssignQuant;
								}
								sSqlNew = Sys.Tools.StringFunctions.Replace(sSqlNew, "$4$", oRS.get_Item("VariantID").lValue);
								
								DataMethods2.glDBExecute(oClientInfo, sSqlNew);
							}
							else
							{
								// Update
								string sClauseUpdateSet;
								
								if (cAssignQuant > cQuantityLeft)
								{
									sClauseUpdateSet = "BaseQuantity=BaseQuantity + " + DataTypeFunctions.Str(cQuantityLeft);
									oReservationAssignments.oMember.set_Prop("QuantityAssigned",oReservationAssignments.oMember.get_cProp("QuantityAssigned") + cQuantityLeft);
									cQuantityLeft = 0;
								}
								else
								{
									sClauseUpdateSet = "BaseQuantity=BaseQuantity + " + DataTypeFunctions.Str(cAssignQuant);
									oReservationAssignments.oMember.set_Prop("QuantityAssigned",oReservationAssignments.oMember.get_cProp("QuantityAssigned") + cAssignQuant);
									cQuantityLeft -= cAssignQuant;
								}
								
								DataMethods2.glDBUpdate(oClientInfo, "tdStockReservationAssignStocks",sClauseUpdateSet,sClauseExist);
							}
							
							// The need is filled, so the scan of this candidate's rows ends, and
							// the outer loop stops on its next check.
							if (cQuantityLeft == 0)
							{
								break;
							}
						}
					}
					oRS.MoveNext();
				}
			}
			return true;
		}

		/// <summary>
		/// Builds a Params XML describing the open variant and serial number split of a reservation
		/// position, with product data, total quantity, unit, decimals and the variant positions.
		/// It returns an empty string when the product has neither variant nor serial dimensions or
		/// the product row is missing. It also returns empty when no open assignment exists and the
		/// product has a dimension with Mandetory 0.
		/// </summary>
		public static string gsXMLGetVariantInfo(ClientInfo oclientinfo,int lReservationPosID)
		{
			string sXml;
			bool bHasVariants = false;
			bool bHasSerialNumbers = false;
			BusinessTasks.Stock.StockVariants.VariantInfo oVariantInfo;
			BusinessTasks.Stock.StockVariants.VariantInfoPos oVariantPos;
			
			Recordset oRSVariantData;
			int lProductID;
			string sGesamtUnit;
			decimal cGesamtQuanity = 0;
			
			ReservationPosition oRP;
			oRP = new ReservationPosition();
			
			oRP.bLoad(oclientinfo,lReservationPosID);
			lProductID = oRP.oMember.get_lProp("ProductID");
			sGesamtUnit = oRP.oMember.get_sProp("Unit");
			
			// Two sub-selects count the product's dimension rows by IsSerialNumber, 0 for variants
			// and -1 for serial numbers, and the counts are read as flags.
			oRSVariantData = DataMethods.grsGetDBRecordset(oclientinfo,
			    "Matchcode,BaseUnit,Warehouse,ProductNumber,StockUnit,IsStock, DivisionDependency, Matchcode, "+
                "HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " + 
                " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " + 
                "  AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                "  AND ProductID=" + lProductID + "  AND IsSerialNumber=0)," +
                "HasSerialNumbers = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " +
                " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                "  AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                "  AND ProductID=" + lProductID+ "  AND IsSerialNumber=-1)",
			    "tdProducts inner join tdProducttypes on tdProducts.productType = tdProducttypes.productTypeID",
                "ProductID=" + lProductID,
			    "","");
			
			if (!oRSVariantData.EOF)
			{
				bHasVariants = oRSVariantData.get_Item("HasVariants").bValue;
				bHasSerialNumbers = oRSVariantData.get_Item("HasSerialNumbers").bValue;
			}
			if (bHasVariants == false && bHasSerialNumbers == false)
				return "";
			
			
			//Jetzt die Varianten ermitteln, falls bestehende Reservierung auswählen, sonst alle Varianten
			
			int lMainVariantID = 0;
			// Only a position with exactly one variant passes its MainVariantID to the header.
			// With several variants or none, 0 is used.
			if (oRP.oVariants.lCount() == 1)
			{
				lMainVariantID = oRP.oVariants[0].oMember.get_lProp("MainVariantID");
			}
			
			oVariantInfo = new BusinessTasks.Stock.StockVariants.VariantInfo();
			
			oVariantInfo.oMember.set_Prop("MainVariantID",lMainVariantID);
			
			bool bReservationExist;
			
			// An assignment counts as open while any of its stock rows has BaseQuantity above
			// QuantityRemoved. Only those rows feed the variant list below.
			bReservationExist = DataMethods.gbDBExists(oclientinfo, "StockWarehouseID", "tdStockReservationAssignStocks INNER JOIN tdStockReservationPosAssignments on " +
				" tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID", "ReservationPosID=" + lReservationPosID.ToString() + " AND tdStockReservationAssignStocks.BaseQuantity > tdStockReservationAssignStocks.QuantityRemoved");
			if (bReservationExist)
			{
                Recordset oRSReservation;
				// Grouping by variant, description and assignment yields one entry per variant and
				// assignment, holding the open quantity. The entries add up to the total quantity.
				oRSReservation = DataMethods.grsGetDBRecordset(oclientinfo, "sum(tdStockReservationAssignStocks.BaseQuantity-tdStockReservationAssignStocks.QuantityRemoved) as Quantity,tdStockReservationAssignStocks.VariantID,tdProductVariants.VariantDesc,tdStockReservationAssignStocks.ReservationPosAssignID", "tdStockReservationAssignStocks" +
					" left JOIN tdProductVariants on " +
					" tdStockReservationAssignStocks.VariantID = tdProductVariants.VariantID" +
					" INNER JOIN tdStockReservationPosAssignments on " +
				" tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID", "ReservationPosID=" + lReservationPosID.ToString() + " AND tdStockReservationAssignStocks.BaseQuantity > tdStockReservationAssignStocks.QuantityRemoved","tdStockReservationAssignStocks.VariantID,tdProductVariants.VariantDesc,tdStockReservationAssignStocks.ReservationPosAssignID");
				while (!oRSReservation.EOF)
				{
					oVariantPos = new BusinessTasks.Stock.StockVariants.VariantInfoPos();
					oVariantPos.cQuantity = oRSReservation.get_Item("Quantity").cValue;
					cGesamtQuanity = cGesamtQuanity + oVariantPos.cQuantity;
					
					oVariantPos.lVariantID = oRSReservation.get_Item("VariantID").lValue;
					oVariantPos.sVariantDesc = oRSReservation.get_Item("VariantDesc").sValue;
					
					//Jetzt die Identgruppen nachlesen, gibt es aber nur bei laufenden Reservierungen
					Recordset oRSSerialNumber;
					// Ident groups are read for the entry's assignment, and only those with serial
					// numbers on the same stock warehouse rows are included.
					oRSSerialNumber = DataMethods.grsGetDBRecordset(oclientinfo,
						"tdStockReservationPosAssignIdents.IdentGroupID", "tdStockReservationPosAssignIdents" + 
						" INNER JOIN tdStockReservationAssignStocks on " +
						" tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignIdents.ReservationPosAssignID" + 
						" INNER JOIN tdStockSerialNumbers on " +
						" tdStockSerialNumbers.IdentGroup = tdStockReservationPosAssignIdents.IdentGroupID " +
						" and tdStockSerialNumbers.StockWarehouseID = tdStockReservationAssignStocks.StockWarehouseID",
						"tdStockReservationAssignStocks.ReservationPosAssignID=" + oRSReservation.get_Item("ReservationPosAssignID").lValue.ToString(),
						"","");
					
					//Muss eine durch Strichpunkt getrennte Liste aller Identgruppen sein
					Sys.Tools.FastString oSB;
					oSB = new Sys.Tools.FastString();
					// Builds the ";"-separated list, adding a separator only once the list already
					// holds an entry.
					while (!oRSSerialNumber.EOF)
					{
						if (Sys.Data.Extensions.bIsNotNullOrEmpty(oSB.sString)) oSB.bAppend(";");
						oSB.bAppend(oRSSerialNumber.get_Item("IdentGroupID").lValue);
						oRSSerialNumber.MoveNext();
					}
					
					oVariantPos.sIdentGroupsComplete = oSB.sString;
					
					oVariantInfo.VariantPositions.Add(oVariantPos,"",-1,-1);
					
					oRSReservation.MoveNext();
				}
			}
			else
			{
				//if this reservation is simple and has no variant assignment, return empty
				if (DataMethods.glGetDBCount(oclientinfo,"tdProductDimensions  inner join tdDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID",
				                             "Mandetory=0  and Productid=" + lProductID.ToString()) > 0)
					return "";
				
				
				// keine Positionsdaten vorhanden, aus den Reservierungsvarianten holen
				foreach (ReservationPosVariant oPosVariant in oRP.oVariants)
				{
					oVariantPos = new BusinessTasks.Stock.StockVariants.VariantInfoPos();
					
					// Each variant entry holds its reserved base quantity minus what has been
					// removed. Its VariantID field carries the MainVariantID of the position
					// variant.
					oVariantPos.cQuantity = oPosVariant.oMember.get_cProp("BaseQuantity") - oPosVariant.cQuantityRemoved(oclientinfo);
					cGesamtQuanity = cGesamtQuanity + oVariantPos.cQuantity;
					oVariantPos.lVariantID = oPosVariant.oMember.get_lProp("MainVariantID");
					oVariantPos.sVariantDesc = DataMethods.gsGetDBValue(oclientinfo,
					    "VariantDesc","tdProductVariants","VariantID=" + oPosVariant.oMember.get_lProp("MainVariantID").ToString());
					
					oVariantInfo.VariantPositions.Add(oVariantPos,"",-1,-1);
				}
			}
			
			Recordset oProductVariantData;
			string sMatchcode;
			string sProductNumber;
			
			int lBaseDecimals = 0;
			int lVariantPrices;
			oProductVariantData = DataMethods.grsGetDBRecordset(oclientinfo,"ProductNumber,Matchcode,BaseUnit,BaseDecimals,VariantPrices","tdProducts","ProductID=" + lProductID.ToString(),"","");
			
			if (!oProductVariantData.EOF)
			{
				sProductNumber = oProductVariantData.get_Item("ProductNumber").sValue;
				sMatchcode = oProductVariantData.get_Item("Matchcode").sValue;
				
				// An empty position unit falls back to the product's base unit and its decimals. A
				// different unit keeps 0 decimals; the base unit gets BaseDecimals.
				if (Sys.Data.Extensions.bIsNullOrEmpty(sGesamtUnit))
				{
					sGesamtUnit = oProductVariantData.get_Item("BaseUnit").sValue;
					lBaseDecimals = oProductVariantData.get_Item("BaseDecimals").lValue;
				}
				else
				{
					if (sGesamtUnit == oProductVariantData.get_Item("BaseUnit").sValue)
						lBaseDecimals = oProductVariantData.get_Item("BaseDecimals").lValue;
				}
				lVariantPrices = oProductVariantData.get_Item("VariantPrices").lValue;
			}
			else
			{
				return "";
			}
			
			// -1 as BaseDecimals sends the decimal count to the product's own entry for the unit
			// in tdProductUnits.
			if (lBaseDecimals == -1)
				lBaseDecimals = DataMethods.glGetDBValue(oclientinfo,"UnitDecimals", "tdProductUnits", "ProductID=" + lProductID.ToString() + " AND Unit=" + DataTools.gsStr2Sql(sGesamtUnit));
			
			string sUnitDesc;
			sUnitDesc = DataMethods.gsGetDBValue(oclientinfo,"UnitDesc", "tdUnits", " UnitName=" + DataTools.gsStr2Sql(sGesamtUnit));
			
			//Erzeugen des Ergebnis XML
			
			sXml = "<Params>";
			sXml = sXml + "<AddQuantity>0</AddQuantity>";
			sXml = sXml + "<ShowUnUsed>-1</ShowUnUsed>";
			sXml = sXml + "<PosID>0</PosID>";
			
			sXml = sXml + "<ProductID>";
			sXml = sXml + lProductID.ToString();
			sXml = sXml + "</ProductID>";
			
			sXml = sXml + "<ProductNumber>";
			// ProductNumber and Matchcode are escaped, so characters such as "<" or "&" in them
			// cannot break the XML.
			sXml = sXml + System.Security.SecurityElement.Escape(sProductNumber);
			sXml = sXml + "</ProductNumber>";
			
			sXml = sXml + "<Matchcode>";
			sXml = sXml + System.Security.SecurityElement.Escape(sMatchcode);
			sXml = sXml + "</Matchcode>";
			
			sXml = sXml + "<Quantity>";
			sXml = sXml + cGesamtQuanity.ToString();
			sXml = sXml + "</Quantity>";
			
			sXml = sXml + "<DisableSerialNumbers>0</DisableSerialNumbers>";
			
			sXml = sXml + "<Unit>";
			sXml = sXml + sGesamtUnit;
			sXml = sXml + "</Unit>";
			
			sXml = sXml + "<UnitDecimals>";
			sXml = sXml + lBaseDecimals.ToString();
			sXml = sXml + "</UnitDecimals>";
			
			sXml = sXml + "<UnitDesc>";
			sXml = sXml + sUnitDesc;
			sXml = sXml + "</UnitDesc>";
			
			sXml = sXml + "<HasVariants>";
			// The two flags are written as integers via glCInt.
			sXml = sXml + DataTypeFunctions.glCInt(bHasVariants).ToString();
			sXml = sXml + "</HasVariants>";
			
			sXml = sXml + "<HasSerialNumbers>";
			sXml = sXml + DataTypeFunctions.glCInt(bHasSerialNumbers).ToString();
			sXml = sXml + "</HasSerialNumbers>";
			
			sXml = sXml + "<WarehouseID>";
			sXml = sXml + "0";
			sXml = sXml + "</WarehouseID>";
			
			sXml = sXml + "<ShowSingle>";
			sXml = sXml + "0";
			sXml = sXml + "</ShowSingle>";
			
			// The variant positions collected above are appended as the inner XML of Params.
			sXml = sXml + oVariantInfo.sXML(true);
			sXml = sXml + "</Params>";
			
			return sXml;
		}
    }
}
