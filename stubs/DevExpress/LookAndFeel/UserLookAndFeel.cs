// Stand-in for DevExpress.LookAndFeel.UserLookAndFeel (no registry serves DevExpress): the paint
// style an element asks for. The stand-in controls paint as their WinForms bases do, so the
// style is kept for the caller only.
namespace DevExpress.LookAndFeel
{
    public class UserLookAndFeel : DevExpress.Skins.ISkinProvider
    {
        /// <summary>The look and feel the elements use unless they set their own.</summary>
        public static UserLookAndFeel Default { get; } = new UserLookAndFeel();

        public UserLookAndFeel ActiveLookAndFeel => UseDefaultLookAndFeel && this != Default ? Default : this;

        public bool UseDefaultLookAndFeel { get; set; } = true;

        /// <summary>Kept only: WinForms controls follow the system's visual styles anyway.</summary>
        public bool UseWindowsXPTheme { get; set; }

        public event System.EventHandler StyleChanged;

        /// <summary>Paints flat: the Flat style, not the default look and feel.</summary>
        public void SetFlatStyle()
        {
            Style = LookAndFeelStyle.Flat;
            UseDefaultLookAndFeel = false;
            OnStyleChanged();
        }

        internal void OnStyleChanged()
        {
            StyleChanged?.Invoke(this, System.EventArgs.Empty);
        }

        public LookAndFeelStyle Style { get; set; } = LookAndFeelStyle.Skin;

        public string SkinName { get; set; }
    }
}
