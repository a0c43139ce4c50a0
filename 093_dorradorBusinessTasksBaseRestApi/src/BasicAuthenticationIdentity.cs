/*
 * A GenericIdentity whose authentication type is always "Basic". Besides the user name it carries
 * the password given to the constructor and a settable client ID.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Net.Http.Headers;
using System.Security.Principal;
using System.Security.Cryptography;
using System.Web.Http.Filters;
namespace dorrador.BusinessTasks.Base.RestApi
{
    public class BasicAuthenticationIdentity : GenericIdentity
    {
        public BasicAuthenticationIdentity(string sName,string sPassword ): base(sName, "Basic")
        {
            this.sPassword = sPassword;
        }
        public string sPassword { get; set; }
        public string sClientID { get; set; }        
    }
}
