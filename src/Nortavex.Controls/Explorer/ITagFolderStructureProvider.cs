/*
 * Contract for fetching a tag folder structure asynchronously from folder business object GUIDs,
 * an optional view id and an optional folder cap.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.Explorer
{
    public interface ITagFolderStructureProvider
    {
        Task<IEnumerable<TagFolderInfo>> GetTagFolderStructure(IEnumerable<string> folderBusinessObjectGuids, long? viewBusinessObjectId, uint? maxFolders);
    }
}
