/*
 * Holds the dialog-parameter XPath and the preview row count, stored as a string, for ImportFile,
 * plus its empty constructor.
 */
using dorrador;
using dorrador.Sys;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;


namespace dorrador.FrontendApp.ASPImport
{
    public partial class ImportFile
    {
        private const string wfDlgConfig = "//Call/Params/DlgParams";
        private const string wfShowRows = "3";

        public ImportFile()
        {

        }

    }
}
