using System;
using System.Web;
using System.Web.Caching;
using wfSysT = dorrador.Sys.Tools;

namespace dorrador.Sys.Xml
{
    /// -----------------------------------------------------------------------------
    /// Project	 : Xml
    /// Class	 : wfEnumXmlNodeTypes
    /// 
    /// -----------------------------------------------------------------------------
    /// <summary>
    /// Enumerates XML Node Types.
    /// </summary>
    /// -----------------------------------------------------------------------------
    public enum wfEnumXmlNodeTypes
    {
        /// No Node Type.
        wfNodeTypeNone = 0,
        /// Element
        wfNodeTypeElement = 1,
        /// Attribute
        wfNodeTypeAttribute = 2,
        /// Text
        wfNodeTypeText = 3,
        /// CDATASection
        wfNodeTypeCDATA = 4,
        /// Comment
        wfNodeTypeComment = 8
    }
}
