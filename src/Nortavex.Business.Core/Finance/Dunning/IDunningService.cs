using System.Collections.Generic;

namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>
    /// Service para emitir formularios de reclamación
    /// </summary>
    public interface IDunningService
    {
        /// <summary>
        /// Returns one dunning result per group formed from the given documents.
        /// </summary>
        IEnumerable<DunningResults> DunDocuments(DunningParameters dunningParameters, IEnumerable<DocumentToDun> documentsToDun);
    }
}
