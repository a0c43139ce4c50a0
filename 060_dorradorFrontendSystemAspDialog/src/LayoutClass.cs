/*
 * Holds the CSS class names and default widths used to render a dialog, read from its XML
 * definition with built-in fallbacks. gbInitDialogLayout fills the dialog-wide values and private
 * per-field defaults from wfLayout. gbInitFieldLayout then starts from those defaults and applies
 * overrides from a field node, so it depends on gbInitDialogLayout or the copying constructor
 * having run first. The copying constructor lets a nested scope start from its parent's settings.
 */
using System.Web;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.FrontendSystem.AspDialog
{
    public class LayoutClass
    {

        /// <summary>
        /// Dialog-wide defaults for the three field classes; gbInitFieldLayout resets the public
        /// field classes to these before applying a field's overrides.
        /// </summary>
        private string msDefaultEntryField ;
        private string msDefaultDlgField;
        private string msDefaultTxtLabelField;
        public string sDialogTable;
        public string sBorderTable;
        public string sEntryField;
        public string sDlgField;
        public string sTxtLabelField;
        public string sDefaultFieldWidth;
        public string sDefaultLabelWidth;
        
        public bool gbInitDialogLayout(ClientInfo oClientInfo, XmlNode oRoot)
        {
            msDefaultEntryField = "entryField";
            msDefaultDlgField = "dlgField";
            msDefaultTxtLabelField = "txtLabelField";
            sDialogTable = "dialogTable";
            sBorderTable = "borderTable";

            // Each lookup is independent: any failure inside its own try leaves the value set
            // above in place.
            try
            {
                sDialogTable = oRoot.selectSingleNode("wfLayout/CLASSDIALOGTABLE").text;
            }
            catch {}

            try
            {
                sBorderTable = oRoot.selectSingleNode("wfLayout/CLASSBORDERTABLE").text;
            }
            catch { }

            try
            {
                msDefaultEntryField = oRoot.selectSingleNode("wfLayout/CLASSENTRYFIELD").text;
            }
            catch { }

            try
            {
                msDefaultDlgField = oRoot.selectSingleNode("wfLayout/CLASSDLGFIELD").text;
            }
            catch { }

            try
            {
                msDefaultTxtLabelField = oRoot.selectSingleNode("wfLayout/CLASSLABELFIELD").text;
            }
            catch { }


            // The widths have no built-in default; when their nodes are absent they keep the
            // previous value, which is null on a new instance.
            try
            {
                sDefaultFieldWidth = oRoot.selectSingleNode("wfLayout/DefaultFieldWidth").text;
            }
            catch { }

            try
            {
                sDefaultLabelWidth = oRoot.selectSingleNode("wfLayout/DefaultLabelWidth").text;
            }
            catch { }

            return true;
        }

        public bool gbInitFieldLayout(ClientInfo oClientInfo, XmlNode oRoot)
        {
            // Field classes start from the dialog defaults, so a field node lacking a CLASS...
            // child inherits the dialog-level class.
            sEntryField = msDefaultEntryField;
            sDlgField = msDefaultDlgField;
            sTxtLabelField = msDefaultTxtLabelField;

            try
            {
                sEntryField = oRoot.selectSingleNode("CLASSENTRYFIELD").text;
            }
            catch { }

            try
            {
                sDlgField = oRoot.selectSingleNode("CLASSDLGFIELD").text;
            }
            catch { }

            try
            {
                sTxtLabelField = oRoot.selectSingleNode("CLASSLABELFIELD").text;
            }
            catch { }
            
                        
            return true;
        }

        public LayoutClass()
        {
           
        }

        /// <summary>
        /// Copies the class names but not the two width fields, which stay null on the copy.
        /// </summary>
        public LayoutClass (LayoutClass oParent)
        {
            msDefaultDlgField = oParent.msDefaultDlgField;
            msDefaultEntryField = oParent.msDefaultEntryField;
            msDefaultTxtLabelField = oParent.msDefaultTxtLabelField;
            sBorderTable = oParent.sBorderTable;
            sDialogTable = oParent.sDialogTable;
            sDlgField = oParent.sDlgField;
            sEntryField = oParent.sEntryField;
            sTxtLabelField = oParent.sTxtLabelField;
        }
    }
}
