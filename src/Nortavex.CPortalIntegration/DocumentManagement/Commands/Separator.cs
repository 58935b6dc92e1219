/*
 * Declares a separator entry among the commands. It carries no caption or picture and can never be
 * executed.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class Separator : BaseCommand
    {
        public Separator(bool showInToolbar = false)
        {
            // A new Guid per instance gives each separator a distinct Key.
            Key = Guid.NewGuid().ToString();
            CaptionKey = string.Empty;
            PictureKey = null;

            // Toolbar visibility is set only when showInToolbar is requested. Otherwise the base
            // default stays.
            if (showInToolbar)
            {
                VisibilityModes = CommandVisibilityModes.FormToolbar;
            }
        }

        public override Task Execute(CommandExecutionParameters executionParameters)
        {
            throw new InvalidOperationException("Separator can not be executed");
        }
    }
}
