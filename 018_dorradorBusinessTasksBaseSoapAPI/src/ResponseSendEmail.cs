namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the response after sending an e-mail.
    /// </summary>
    public class ResponseSendEmail : SoapAPIResponse
    {
    }
}
