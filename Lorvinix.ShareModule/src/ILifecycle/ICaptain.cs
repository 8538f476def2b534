/*
 * Extends the soldier contract with restart, suspend and comeback calls returning string results,
 * plus disposeForRestart and halt.
 */
namespace Lorvinix.ShareModule.ILifecycle
{
    public interface ICaptain:ISoldier
    {
        HandleResult<string> restart();
        HandleResult<string> suspend();
        HandleResult<string> comeback();
        void disposeForRestart();
        void halt();
    }
}
