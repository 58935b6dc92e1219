// Stand-in for DevExpress.Utils.Commands.ICommandUIState (no registry serves DevExpress): the state a
// command gives the menu entry or button that shows it: enabled, visible, checked, value.
namespace DevExpress.Utils.Commands
{
    public interface ICommandUIState
    {
        bool Enabled { get; set; }
        bool Visible { get; set; }
        bool Checked { get; set; }
        object EditValue { get; set; }
    }

    /// <summary>A UI state whose value has a type (its EditValue is the same value).</summary>
    public interface IValueBasedCommandUIState<T> : ICommandUIState
    {
        T Value { get; set; }
    }
}
