using System;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains a product reservation.
    /// </summary>
    public class ProductStockReservation : TypedObject
    {
        /// <summary>
        /// Contains the temporary identifier.
        /// </summary>
        public int ReservationID
        {
            // Reads zero until an identifier has been assigned.
            get { return oDyn.get_lProp("ReservationID", 0); }
            set { oDyn.set_Prop("ReservationID", value); }
        }

        /// <summary>
        /// Contains the session identifier.
        /// </summary>
        public string SessionID
        {
            get { return oDyn.get_sProp("SessionID", ""); }
            set { oDyn.set_Prop("SessionID", value); }
        }

        /// <summary>
        /// Contains the generated number of the reservation.
        /// </summary>
        public string ReservationNumber
        {
            get { return oDyn.get_sProp("ReservationNumber", ""); }
            set { oDyn.set_Prop("ReservationNumber", value); }
        }

        /// <summary>
        /// Contains the identifier of the reservation address.
        /// </summary>
        public int AddressID
        {
            get { return oDyn.get_lProp("AddressID", 0); }
            set { oDyn.set_Prop("AddressID", value); }
        }

        /// <summary>
        /// Contains the date of the reservation.
        /// </summary>
        public DateTime ReservationDate
        {
            // Unset dates read as DateTime.MinValue, parsed from 0001-01-01; compare against that
            // value to detect a missing date.
            get { return oDyn.get_dtProp("ReservationDate", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("ReservationDate", value); }
        }

        /// <summary>
        /// Contains the end date of the reservation.
        /// </summary>
        public DateTime ReservationUntil
        {
            // Same MinValue default as ReservationDate, so an unset end date reads as year one
            // rather than null.
            get { return oDyn.get_dtProp("ReservationUntil", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("ReservationUntil", value); }
        }

        /// <summary>
        /// Contains the estimated date of the reservation.
        /// </summary>
        public DateTime DeliveryDate
        {
            // Also defaults to DateTime.MinValue when not assigned.
            get { return oDyn.get_dtProp("DeliveryDate", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("DeliveryDate", value); }
        }

        /// <summary>
        /// Contains the match code.
        /// </summary>
        public string Matchcode
        {
            get { return oDyn.get_sProp("Matchcode", ""); }
            set { oDyn.set_Prop("Matchcode", value); }
        }

        /// <summary>
        /// Contains the identifier of the product.
        /// </summary>
        public int ProductID
        {
            get { return oDyn.get_lProp("ProductID", 0); }
            set { oDyn.set_Prop("ProductID", value); }
        }

        /// <summary>
        /// Contains the identifier of the product variant.
        /// </summary>
        public int VariantID
        {
            get { return oDyn.get_lProp("VariantID", 0); }
            set { oDyn.set_Prop("VariantID", value); }
        }

        /// <summary>
        /// Contains the quantity of the product.
        /// </summary>
        public decimal Quantity
        {
            // Decimal so fractional quantities can be reserved; unset reads as zero.
            get { return oDyn.get_cProp("Quantity", 0); }
            set { oDyn.set_Prop("Quantity", value); }
        }

        /// <summary>
        /// Contains the information whether the reservation was deleted.
        /// </summary>
        public bool IsReservationRemoved
        {
            // Set on entries returned after deleting reservations; false by default.
            get { return oDyn.get_bProp("IsReservationRemoved", false); }
            set { oDyn.set_Prop("IsReservationRemoved", value); }
        }

        public ProductStockReservation() { }
        /// <summary>
        /// Fills only session, product, quantity and date; ReservationID, VariantID and
        /// ReservationUntil keep their defaults.
        /// </summary>
        public ProductStockReservation(string sSessionID, int lProductID, decimal cQuantity, DateTime dtReservationDate)
        {
            SessionID = sSessionID;
            ProductID = lProductID;
            Quantity = cQuantity;
            ReservationDate = dtReservationDate;
        }
    }
}
