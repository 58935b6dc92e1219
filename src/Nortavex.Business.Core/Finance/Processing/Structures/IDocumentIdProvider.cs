/*
 * Anything exposing a single read-only ItemUniqueId through the UniqueId property.
 */
using Nortavex.ObjectModel;
// ReSharper disable InconsistentNaming

namespace Nortavex.Business.Finance.Processing.Structures
{
    public interface IDocumentIdProvider
    {
        ItemUniqueId UniqueId { get; }
    }
}
