/*
 * Plain data holder for one leaf menu entry, built by GetExplorerMenu from a third-level view row.
 */
namespace Nortavex.Business.Common.Explorer
{
    internal class ExplorerMenuItemInfo
    {
        public long Id { get; internal set; }

        /// <summary>
        /// Id of the second-level group this item belongs to.
        /// </summary>
        public long GroupId { get; internal set; }

        public int Order { get; internal set; }

        public string DisablingRegistryEntryGuid { get; internal set; }

        public string SecurityGroupGuid { get; internal set; }

        public long BusinessObjectId { get; internal set; }

        /// <summary>
        /// Set to a fresh random GUID on every menu load, so it cannot identify an item across
        /// separate loads.
        /// </summary>
        public string ItemGuid { get; internal set; }

        public string CountSQL { get; internal set; }

        public long CountBisnessObjectId { get; internal set; }
    }
}
