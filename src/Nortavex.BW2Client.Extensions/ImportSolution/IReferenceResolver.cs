namespace Nortavex.BW2Client.Extensions.ImportSolution
{
    /// <summary>
    /// Provices a functionality to resolve references.
    /// </summary>
    /// <remarks>When item is exported, a reference will be converted to an integer value. After importing into another database, the ID of a referenced item may change.</remarks>
    public interface IReferenceResolver
    {
        /// <summary>
        /// Adds an item which's reference has to be resolved.
        /// </summary>
        /// <param name="resolveSQL">SQL statement to resolve a reference. The value has to be an @index</param>
        void AddItem(string resolveSQL);
    }
}
