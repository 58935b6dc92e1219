/*
 * Resolves translation text for a key through the portal of a business item created from the same
 * item identifier InteractiveContext uses.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions
{
    internal class LocalizationService : ILocalizationService
    {
        private const string itemGuid = "32fe57cc-0674-46c2-bd90-b106723e7b21";
        private readonly BusinessItem businessItem;

        public LocalizationService(Portal portal)
        {
            // The item is used only to reach its Portal.
            this.businessItem = portal.CreateItem(itemGuid, false);
        }

        public string GetText(string key)
        {
            return this.businessItem.Portal.Translation.GetTranslationText(key);
        }
    }
}
