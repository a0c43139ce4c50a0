/*
 * Calls two DialogTools helpers directly, without a web request: default-value resolution for
 * dialog fields, and the markup of a collapsible section.
 */
using static TestSession;
using System.Data;
using dorrador.FrontendSystem.AspDialog;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// 060 dorrador.FrontendSystem.AspDialog: a dialog field's default value from the session and the
// dialog's values; a collapsible section's switch.
public class AspDialogTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void DefaultValueFromSessionOrDialogValues()
    {
        var oClientInfo = goSession();
        // $User$ resolves to the session user's initials; $Value$ followed by a name reads that
        // element from the values XML and gives "" when it is absent; any other text comes back
        // unchanged.
        Assert.Equal("ADM", DialogTools.gsGetDialogDefaultValue(oClientInfo, "$User$", ""));
        Assert.Equal("K100", DialogTools.gsGetDialogDefaultValue(oClientInfo, "$Value$Customer", "<A><Customer>K100</Customer></A>"));
        Assert.Equal("", DialogTools.gsGetDialogDefaultValue(oClientInfo, "$Value$Supplier", "<A><Customer>K100</Customer></A>"));
        Assert.Equal("fest", DialogTools.gsGetDialogDefaultValue(oClientInfo, "fest", ""));
    }

    [Fact]
    public void OptionalSectionStartsClosed()
    {
        var oClientInfo = goSession();
        // An optional section's div is rendered with display:none and a required one without it;
        // the double spaces are part of the exact markup being matched.
        Assert.Contains("<div id=\"divDlgSwitchAspDialogTestsOpt\"  style=\"display:none\"  >", DialogTools.gsDrawSwitch(oClientInfo, "AspDialogTestsOpt", true, ""));
        Assert.Contains("<div id=\"divDlgSwitchAspDialogTestsReq\"  >", DialogTools.gsDrawSwitch(oClientInfo, "AspDialogTestsReq", false, ""));
    }
}
