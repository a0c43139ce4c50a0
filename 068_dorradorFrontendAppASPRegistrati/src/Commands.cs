namespace dorrador.FrontendApp.ASPRegistration
{
    /// <summary>
    /// The admin command collection that ICommandInterface.oCommands hands out. No file of the
    /// code reads its members, so it declares none.
    /// </summary>
    public class Commands
    {
    }
}
