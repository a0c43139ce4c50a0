/*
 * Response type adding no fields to SoapAPIResponse; it has only an empty constructor.
 */
using System.Xml.Serialization;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class ResponseFastComponentPos:SoapAPIResponse
	{
		public ResponseFastComponentPos()
		{ }
	}
}
