/*
 * Adds a group action of type MenuStructure through the shared menu-step base, which handles
 * placement after an anchor key, the level check and the applied test. When another action is
 * later placed right after this group without an explicit level, the base expects it one level
 * deeper.
 */
using OblaTec.BW2Browser.Infos;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    /// <summary>
    /// Adds a group action that serves as a submenu container for other actions.
    /// </summary>
    public class AddActionMenuStructureStep : AddActionMenuStepBase
    {
        public AddActionMenuStructureStep(long businessObjectId, string key, string captionKey, string pictureId, string menuKeyToAddAfter)
            : base(ActionType.MenuStructure, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter)
        {
        }

        /// <summary>
        /// The base rejects a level below 1, and Apply throws if the level is higher than the one
        /// the new action was created with.
        /// </summary>
        public AddActionMenuStructureStep(long businessObjectId, string key, string captionKey, string pictureId, string menuKeyToAddAfter, int level)
            : base(ActionType.MenuStructure, businessObjectId, key, captionKey, pictureId, menuKeyToAddAfter, level)
        {
        }

        public override string ToString()
        {
            return "Create menu structure [" + key + "] with " + GetActionPropertiesDescription();
        }
    }
}
