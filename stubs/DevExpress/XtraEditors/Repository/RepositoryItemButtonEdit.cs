// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit (no registry serves
// DevExpress): the buttons of a button editor and the event a click on one raises.
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemButtonEdit : RepositoryItemTextEdit
    {
        public RepositoryItemButtonEdit()
        {
            Buttons.Add(new EditorButton());
        }

        public event ButtonPressedEventHandler ButtonClick;

        public EditorButtonCollection Buttons { get; } = new EditorButtonCollection();

        public BorderStyles ButtonsStyle { get; set; }

        public DefaultBoolean AllowHtmlDraw { get; set; } = DefaultBoolean.Default;

        /// <summary>Raises ButtonClick (and the button's Click) for a click on the button.</summary>
        internal void PerformButtonClick(object editor, EditorButton button)
        {
            button.PerformClick();
            ButtonClick?.Invoke(editor, new ButtonPressedEventArgs(button));
        }
    }
}
