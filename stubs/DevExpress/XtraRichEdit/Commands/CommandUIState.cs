// Stand-in for DevExpress (no registry serves it): the UI state a command is run with.
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.Commands
{
	public class DefaultCommandUIState : ICommandUIState
	{
		public bool Enabled { get; set; } = true;
		public bool Visible { get; set; } = true;
		public bool Checked { get; set; }
		public object EditValue { get; set; }
	}

	public class DefaultValueBasedCommandUIState<T> : DefaultCommandUIState, IValueBasedCommandUIState<T>
	{
		public T Value
		{
			get => EditValue is T value ? value : default(T);
			set => EditValue = value;
		}
	}
}
