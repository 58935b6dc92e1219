/*
 * Adds a separator entry to an action menu through the base placement logic, with a fixed caption
 * of dashes and no picture. Because the caption is fixed, IsApplied compares the stored caption
 * against the dashes.
 */
using OblaTec.BW2Browser.Infos;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class AddActionSeparatorStep : AddActionMenuStepBase
    {
        public AddActionSeparatorStep(long businessObjectId, string key, string menuKeyToAddAfter)
            : base(ActionType.Separator, businessObjectId, key, "-----", null, menuKeyToAddAfter)
        {
        }


        public AddActionSeparatorStep(long businessObjectId, string key, string menuKeyToAddAfter, int level)
            : base(ActionType.Separator, businessObjectId, key, "-----", null, menuKeyToAddAfter, level)
        {
        }

        public override string ToString()
        {
            // The text covers only the key and the placement, not caption, picture or level.
            string result = "Create action separator [" + key + "].";
            if (string.IsNullOrEmpty(menuKeyToAddAfter))
                result += " Place it as first";
            else
                result += " Place it after [" + (menuKeyToAddAfter ?? "NULL") + "]";

            return result;
        }
    }
}
