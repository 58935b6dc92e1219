namespace Nortavex.WS.Entities
{
    /// <summary>
    /// An entity of the web service that carries the Prime record it stands for: its id and its
    /// modification stamp.
    /// </summary>
    public interface IEntity
    {
        long PrimeId { get; }

        long PrimeModified { get; }
    }
}
