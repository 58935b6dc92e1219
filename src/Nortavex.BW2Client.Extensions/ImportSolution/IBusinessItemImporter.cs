/*
 * Contract for importing a business item from a binary stream into a DBScript, with references
 * registered through an IReferenceResolver.
 */
using OblaTec.BW2Browser.Database;
using System.IO;

namespace Nortavex.BW2Client.Extensions.ImportSolution
{
    public interface IBusinessItemImporter
    {
        void Import(DBScript script, BinaryReader reader, IReferenceResolver referenceResolver);
    }
}
