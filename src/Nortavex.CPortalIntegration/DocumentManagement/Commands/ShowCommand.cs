/*
 * Does no server or file work. Execute hands straight to the host's Show and returns a completed
 * task, so awaiting it finishes at once.
 */
using OblaTec.BW2Browser;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    /// <summary>
    /// Opens the document's properties form through the host.
    /// </summary>
    public class ShowCommand : BaseCommand
    {
        private readonly IModelHost modelHost;

        public ShowCommand(DocumentOperations documentOperations)
        {
            Key = "Show";
            CaptionKey = "Properties";
            PictureKey = "genproperties";
            Enabled = documentOperations.HasFlag(DocumentOperations.ViewData);
            Level = 2;
        }

        /// <summary>
        /// Only this constructor sets modelHost. The operations-only constructor leaves it null,
        /// and Execute calls it.
        /// </summary>
        public ShowCommand(IModelHost modelHost, DocumentOperations operations)
        : this(operations)
        {
            this.modelHost = modelHost;
        }

        public override Task Execute(CommandExecutionParameters executionParameters)
        {
            modelHost.Show();
            return Task.CompletedTask;
        }
    }
}
