using System;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspReports
{
    /// <summary>
    /// Represents a page of the Report - after the 'Render' of the SmartReport this object has the content as String
    /// </summary>
    public sealed class SmartReportPage
    {
        /// <summary>
        /// Page numbers are set once in the constructor and cannot change afterwards.
        /// </summary>
        private int mlPageNumber;
        private string sContent;

        public SmartReportPage(int lPageNumber)
        {
            this.mlPageNumber = lPageNumber;
        }


        public int PageNumber
        {
            get
            {
                return this.mlPageNumber;
            }
        }

        public string Content
        {
            get
            {
                return sContent;
            }
        }

        /// <summary>
        /// Internal so only the report rendering code can fill the content; before that Content is
        /// null.
        /// </summary>
        internal void SetContent(string sValue)
        {
            this.sContent = sValue;
        }
    }
}
