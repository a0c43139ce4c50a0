/*
 * Splits a class reference into a module and a class in this namespace, then runs the named
 * function through the shared invoker and logs any error text it returns; without both class and
 * function there is nothing to run and the call counts as successful.
 */
namespace dorrador.FrontendApp.ASPImport
{
    public class AfterSave
    {
        public bool gbExecute(Sys.Data.ClientInfo oClientInfo, string sMenuID, string sClass, string sFunction)
        {
            string sClassDotNet;
            string sDotNetModule;
            string sError = "";
            bool bExecute = false;

            // Local variables
            string[] vCP;

            if ((Sys.Data.Extensions.bIsNotNullOrEmpty(sClass)) && (Sys.Data.Extensions.bIsNotNullOrEmpty(sFunction)))
            {
                // The part before the first dot names the module, the next part the class.
                vCP = Sys.Tools.StringFunctions.Split(sClass, ".");

                sClassDotNet = "dorrador.FrontendApp.ASPImport." + vCP[1];
                sDotNetModule = vCP[0];

                // A trailing "11" is dropped from the module, so "Sales11" becomes "Sales".
                if (Sys.Tools.StringFunctions.Right(sDotNetModule, 2) == "11")
                {
                    sDotNetModule = Sys.Tools.StringFunctions.Mid(sDotNetModule, 1, Sys.Tools.StringFunctions.Len(sDotNetModule) - 2);
                }

                bExecute = Sys.Main.Tools.gbExecuteMethod(oClientInfo, sDotNetModule, sClassDotNet, Sys.Tools.StringFunctions.Trim(sFunction), sMenuID, ref sError);

                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sError)) oClientInfo.LogSysEvent(sError);
            }
            else
            {
                bExecute = true;
            }

            return bExecute;
        }
    }
}
