/*
 * Plain data holder for one menu group, filled by ExplorerRepository.GetExplorerMenu from a first-
 * or second-level view row.
 */
namespace Nortavex.Business.Common.Explorer
{
    internal class ExplorerMenuGroupInfo
    {
        public long Id { get; internal set; }

        /// <summary>
        /// Zero marks a top-level group, and a second-level group holds the Id of its first-level
        /// parent.
        /// </summary>
        public long ParentId { get; set; }

        public int Order { get; internal set; }

        public string SecurityGroupGuid { get; set; }

        public string DisablingRegistryEntryGuid { get; internal set; }

        public string Caption { get; internal set; }

        public string IconName { get; internal set; }
    }
}
