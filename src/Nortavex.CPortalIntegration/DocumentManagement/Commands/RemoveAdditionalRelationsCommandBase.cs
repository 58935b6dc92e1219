/*
 * Builds a menu entry whose child actions remove items from additional relations. The controller
 * supplies those actions for the given relation guids and the document link object, and the entry
 * itself is only a submenu.
 */
using Nortavex.Business;
using Nortavex.Business.Common;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class RemoveAdditionalRelationsCommandBase : BaseCommand
    {
        /// <summary>
        /// Field initialisers run before the constructor body, so the controller is ready when the
        /// child actions are built.
        /// </summary>
        private readonly IAdditionalRelationController additionalRelationController = ContainerFactory.GetItem<IAdditionalRelationController>();
        public RemoveAdditionalRelationsCommandBase(DocumentOperations operations, string key, string[] additionalRelationGuid)
        {
            // For example, key DocumentAdditionalRelations gives
            // DocumentAdditionalRelations:RemoveMultiItemRelation.
            Key = $"{key}:RemoveMultiItemRelation";
            CaptionKey = "RemoveItems";
            PictureKey = "removeitem";
            Level = 2;
            Enabled = operations.HasFlag(DocumentOperations.Edit);
            ChildActionsData = additionalRelationController.GetRemoveMultiItemRelationActionsData(additionalRelationGuid, Constants.DocumentManagement.Objects.DocumentLink.Guid);
        }

        // Its child actions are chosen in a submenu; the menu itself is never run.
        public override System.Threading.Tasks.Task Execute(CommandExecutionParameters executionParameters) =>
            throw new System.InvalidOperationException("Command with child actions can not be executed");
    }
}
