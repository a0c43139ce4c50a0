/*
 * Status envelope for an API reply: it starts as OK with empty error fields, and SetError switches
 * it to ERROR with a code and a message.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    using Microsoft.VisualBasic;
    using System;

    public class SoapAPIResponse : TypedObject
    {
        public string ResponseCode;
        public string ErrCode;
        public string ErrMsg;

        /// <summary>
        /// Reports the current local time on every read and discards any assigned value.
        /// </summary>
        public DateTime ResponseTime
        {
            get
            {
                return DateAndTime.Now;
            }
            set
            {
            }
        }

        public SoapAPIResponse()
        {
            this.ResponseCode = "OK";
            this.ErrCode = "";
            this.ErrMsg = "";
        }

        public void SetError(string ErrorCode, string ErrorMsg)
        {
            this.ErrCode = ErrorCode;
            this.ErrMsg = ErrorMsg;
            this.ResponseCode = "ERROR";
        }
    }
}
