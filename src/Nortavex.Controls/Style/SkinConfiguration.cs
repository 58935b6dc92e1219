/*
 * Adjusts the shared Office 2013 ribbon skin so the status bar background and the form's status
 * bar area use the given base colour, then tells controls that the look and feel has changed.
 * Because the skin object comes from the default SkinManager, the change affects every control
 * using that skin.
 */
namespace Nortavex.Controls.Style
{
    using System.Drawing;

    using DevExpress.LookAndFeel;
    using DevExpress.Skins;

    internal static class SkinConfiguration
    {
        public const string Office2013SkinName = "Office 2013";

        public static void Init(Color baseColor)
        {
            var skin = SkinManager.Default.GetSkin(SkinProductId.Ribbon, Office2013SkinName);

            skin[RibbonSkins.SkinStatusBarBackground].Color.BackColor = baseColor;

            SkinElement statusBarBackgroundElement = skin[RibbonSkins.SkinStatusBarFormBackground];
            statusBarBackgroundElement.Image.SizingMargins.Bottom = 0;
            statusBarBackgroundElement.Color.SolidImageCenterColor = baseColor;

            // Without this notification, controls already on screen would keep painting with the
            // old skin values.
            LookAndFeelHelper.ForceDefaultLookAndFeelChanged();
        }
    }
}
