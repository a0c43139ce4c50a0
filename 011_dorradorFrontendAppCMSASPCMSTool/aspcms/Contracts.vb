Namespace Global.dorrador.BusinessTasks.CMS.CMSContentTypes

    Public Module wfICMSContentTypes
        ''' <summary>A content type: renders one content element of a CMS page as HTML.</summary>
        Public Interface ICMSContentTypeClass
            Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String
        End Interface
    End Module

End Namespace

Namespace Global.dorrador.BusinessTasks.CMS.CMSAddIn

    Public Module wfICMSAddin
        ''' <summary>An add-in of a site type, run before and after the page is built.</summary>
        Public Interface ICMSAddin
            Function gbRunAction(ByVal oCMSInfo As Object, ByVal bAfter As Boolean) As Boolean
        End Interface

        ''' <summary>An add-in that prepares its site type once per page.</summary>
        Public Interface ICMSAddinInit
            Function gbInitSiteType(ByVal oCMSInfo As Object, ByVal lSiteTypeID As Integer) As Boolean
        End Interface

        ''' <summary>The configuration of a site type, read and saved by the CMS administration.</summary>
        Public Interface ICMSSiteTypeConfig
            Function gbUpdate(ByVal oClientInfo As ClientInfo, ByVal oXML As dorrador.Sys.Xml.XmlDocument) As Boolean
            Function gsGetConfig(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As String
        End Interface
    End Module

End Namespace
