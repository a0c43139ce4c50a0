/*
 * Requires implementers to expose a read-only Commands instance through oCommands.
 */
namespace dorrador.FrontendApp.ASPRegistration
{
    public interface ICommandInterface
    {
        Commands oCommands
        {
            get;
        }
    }
}
