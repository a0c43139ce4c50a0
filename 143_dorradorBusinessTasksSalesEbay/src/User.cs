/*
 * Wraps the eBay API's UserType as a read-only value object holding user ID, first and last name,
 * e-mail, PayPal e-mail and positive-feedback percentage. The constructors copy the values in from
 * a UserType. The properties only return the copied fields, and nothing changes them after
 * construction.
 */
using System;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class User
    {
        #region Attributes

        private String msEMail;
        private String msPayPalEMail;
        private decimal mcPositiveFeedbackPercent;

        private String msUser;
        private String msFirstName;
        private String msLastName;

        #endregion    // of Attributes

        #region Properties

        public String sEMail
        {
            get { return msEMail; }
        }

        public String sPayPalEMail
        {
            get { return msPayPalEMail; }
        }

        public decimal cPositiveFeedbackPercent
        {
            get { return mcPositiveFeedbackPercent; }
        }

        public String sUser
        {
            get { return msUser; }
        }

        public String sFirstName
        {
            get { return msFirstName; }
        }

        public String sLastName
        {
            get { return msLastName; }
        }

        #endregion	// of Properties

        #region Constructors, Destructor, Initialization

        /// <summary>
        /// Leaves every string null and the feedback percentage at 0.
        /// </summary>
        public User()
        { }

        public User(UserType oUserType)
        {
            // Each null check leaves a missing source value at the field's default null, so the
            // object never holds more than eBay sent.
            if (oUserType.UserID != null) msUser = oUserType.UserID;
            if (oUserType.Email != null) msEMail = oUserType.Email;
            if (oUserType.UserFirstName != null) msFirstName = oUserType.UserFirstName;
            if (oUserType.UserLastName != null) msLastName = oUserType.UserLastName;
            // The Specified flag tells whether eBay sent a percentage at all; without it the
            // percentage stays 0, otherwise gcCCur converts it to decimal.
            if (oUserType.PositiveFeedbackPercentSpecified) mcPositiveFeedbackPercent = DataTypeFunctions.gcCCur(oUserType.PositiveFeedbackPercent);
        }


        /// <summary>
        /// Copies the same values as the one-argument constructor, plus the PayPal address taken
        /// from the argument rather than from UserType; a null argument leaves it null.
        /// </summary>
        public User(UserType oUserType, string sPayPalEMail)
        {
            if (oUserType.UserID != null) msUser = oUserType.UserID;
            if (oUserType.Email != null) msEMail = oUserType.Email;
            if (oUserType.UserFirstName != null) msFirstName = oUserType.UserFirstName;
            if (oUserType.UserLastName != null) msLastName = oUserType.UserLastName;
            if (oUserType.PositiveFeedbackPercentSpecified) mcPositiveFeedbackPercent = DataTypeFunctions.gcCCur(oUserType.PositiveFeedbackPercent);
            if (sPayPalEMail != null) msPayPalEMail = sPayPalEMail;
        }

        #endregion	// of Constructors

    }    // of class User
}
