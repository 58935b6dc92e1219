/*
 * Builds a reports submenu for documents whose child actions come from IReportActionService for
 * the document object id; the menu itself is never run.
 */
using OblaTec.BW2Browser;
using Nortavex.Business;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class ReportsCommand : BaseCommand
    {
        /// <summary>
        /// Resolved in the field initialiser, so it exists before the constructor asks it for
        /// actions.
        /// </summary>
        private readonly IReportActionService reportActionService = ContainerFactory.GetItem<IReportActionService>();
        public ReportsCommand(DocumentOperations operations)
        {
            Key =   "ReportsMenu";
            CaptionKey = "Reports";
            PictureKey = "sysreportsreport";
            ChildActionsData = reportActionService.GetReportActionsData(new[] { Constants.DocumentManagement.Objects.Document.Id });
            
            // With no report actions the command is disabled whatever the user's permissions;
            // otherwise View alone decides.
            if (this.ChildActionsData.Count == 0)
            {
                Enabled = false;
                return;
            }
            Enabled = operations.HasFlag(DocumentOperations.View);
        }

        // Its child actions are chosen in a submenu; the menu itself is never run.
        public override System.Threading.Tasks.Task Execute(CommandExecutionParameters executionParameters) =>
            throw new System.InvalidOperationException("Command with child actions can not be executed");
    }
}
