' Stand-in for Silverlight's System.Windows.Browser (the HTML bridge between a Silverlight control
' and its host web page), which exists only inside the Silverlight browser plug-in: the members
' 037 calls. There is no host page here, so HtmlPage.Window throws InvalidOperationException, as
' Silverlight does when the HTML bridge is not enabled.
Namespace System.Windows.Browser

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class ScriptableTypeAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property Or AttributeTargets.Event)>
    Public NotInheritable Class ScriptableMemberAttribute
        Inherits Attribute
    End Class

    Public NotInheritable Class HtmlWindow
        Public Function Invoke(ByVal name As String, ByVal ParamArray args As Object()) As Object
            Throw New InvalidOperationException("No host page.")
        End Function
    End Class

    Public NotInheritable Class HtmlPage
        Public Shared ReadOnly Property Window As HtmlWindow
            Get
                Throw New InvalidOperationException("The HTML bridge is not enabled: there is no host page.")
            End Get
        End Property
    End Class

End Namespace
