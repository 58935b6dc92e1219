/*
 * Builds a sequence of command collections and takes no input itself.
 */
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public interface IProcessingBuilder
    {
        IEnumerable<CommandCollection> Build();
    }
}
