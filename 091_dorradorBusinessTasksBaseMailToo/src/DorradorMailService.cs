using System.Web.Services;
using System.Web.Services.Protocols;

namespace dorrador.BusinessTasks.Base.MailTools.DorradorMailService
{
	/// <summary>
	/// Client of the vendor's mail web service (the web reference "DorradorMailService"); its URL
	/// is set from tsSettings.DorradorMailServiceURL before the call.
	/// </summary>
	[WebServiceBinding(Name = "MailServiceSoap", Namespace = "http://tempuri.org/")]
	public class MailService : SoapHttpClientProtocol
	{
		[SoapDocumentMethod("http://tempuri.org/gsSendMailAttachments", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public string gsSendMailAttachments(string sPassword, int lMailFormat, string sFrom, string sTo, string sCC, string sBCC, string sSubject, string sBody, int lAttachmentType)
		{
			return (string)Invoke("gsSendMailAttachments", new object[] { sPassword, lMailFormat, sFrom, sTo, sCC, sBCC, sSubject, sBody, lAttachmentType })[0];
		}
	}
}
