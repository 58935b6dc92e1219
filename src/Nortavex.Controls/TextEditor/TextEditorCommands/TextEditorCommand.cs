using System.Windows.Forms;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>Represents a TextEditor command.</summary>
    public class TextEditorCommand
    {
        /// <summary>Gets or sets a command.</summary>
        public DevExpress.XtraRichEdit.Commands.RichEditCommand Command { get; set; }

        /// <summary>Gets or sets a key.</summary>
        public string Key { get; set; }

        /// <summary>Gets or sets a caption.</summary>
        public string Caption { get; set; }

        /// <summary>Gets or sets a picture id.</summary>
        public string PictureID { get; set; }

        /// <summary>Gets or sets a tooltip.</summary>
        public string Tooltip { get; set; }

        /// <summary>Gets or sets a shortcut.</summary>
        public Shortcut Shortcut { get; set; }
    }

    /// <summary>Represents a shortcut.</summary>
    public class Shortcut
    {
        /// <summary>Gets or sets a key.</summary>
        public Keys Key { get; set; }

        /// <summary>Gets or sets a modifier.</summary>
        public Keys Modifier { get; set; }
    }
}
