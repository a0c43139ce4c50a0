/*
 * Holds the component, namespace and class name that oCreateEDMByDataAccess loads for a registered
 * controller.
 */
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class APIController
    {
        public APIController()
        {
        }
        public string sClass = "";
        public string sComponent = "";
        public string sNamespace = "";
    }
}
