/*
 * Runs dunning by asking the grouping for document groups and passing each group, with the same
 * parameters, to the notice creator. It returns one result per group, in the order the grouping
 * yields them. Both collaborators come in through the constructor.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>
    /// Service for performing dunning
    /// </summary>
    public class DunningService : IDunningService
    {
        private IDunningGrouping grouping;
        private IDunningNoticeCreator creator;


        /// <constructor />

        public DunningService(IDunningGrouping grouping, IDunningNoticeCreator creator)
        {
            this.grouping = grouping;
            this.creator = creator;
        }
        /// <see cref="IDunningService.DunDocuments"/>
        public IEnumerable<DunningResults> DunDocuments(DunningParameters dunningParameters, IEnumerable<DocumentToDun> documentsToDun)
        {
            var result = new List<DunningResults>();
            foreach (var documentGroup in grouping.GroupDocumentsToDun(documentsToDun))
            {

                // Each notice is created as soon as its group is enumerated, so a failure here
                // leaves earlier notices created but returns nothing.
                result.Add(creator.CreateDunningNotice(dunningParameters, documentGroup));

            }
            return result;
        }
    }
}
