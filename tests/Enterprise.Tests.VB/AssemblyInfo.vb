' The database tests share one database and one logged-in session: run them one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
' The program reads and writes German dates and numbers: the tests run under the culture its
' installation has (de-DE, as web/Web.config sets for the web application).
<Assembly: GermanCulture>

<AttributeUsage(AttributeTargets.Assembly)>
Friend NotInheritable Class GermanCultureAttribute
    Inherits Xunit.Sdk.BeforeAfterTestAttribute

    Public Overrides Sub Before(oMethod As System.Reflection.MethodInfo)
        Dim oCulture = System.Globalization.CultureInfo.GetCultureInfo("de-DE")
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = oCulture
        System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = oCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = oCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = oCulture
    End Sub
End Class
