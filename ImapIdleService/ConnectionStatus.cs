/*
 * Four states a connection can report, including new mail and locked.
 */
namespace ImapIdleService
{ 
    public enum ConnectionStatus
    {
        Connected, 
        Disconnected,
        GotNewMail,
        Locked
    }
}
