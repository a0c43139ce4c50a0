/*
 * Response whose payload is a list of strings in Items, null until set.
 */
using System.Xml.Serialization;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseAttributeItems: SoapAPIResponse
	{
		public List<string> Items = null;
	}
}
