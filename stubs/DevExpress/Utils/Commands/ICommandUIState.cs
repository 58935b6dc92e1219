// Stand-in for DevExpress.Utils.Commands.ICommandUIState (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.Utils.Commands
{
    public interface ICommandUIState
    {
    }
}
