// The database tests share one database and one logged-in session: run them one after another.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
// The program reads and writes German dates and numbers: the tests run under the culture its
// installation has (de-DE, as web/Web.config sets for the web application).
[assembly: GermanCulture]

[System.AttributeUsage(System.AttributeTargets.Assembly)]
sealed class GermanCultureAttribute : Xunit.Sdk.BeforeAfterTestAttribute
{
    public override void Before(System.Reflection.MethodInfo oMethod)
    {
        var oCulture = System.Globalization.CultureInfo.GetCultureInfo("de-DE");
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = oCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture = oCulture;
    }
}
