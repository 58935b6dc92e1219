namespace Nortavex.Previews.Models
{
    public class SQLInfo : SQLBaseInfo
    {
        public string Text { get; set; }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <returns>A string that represents the current object.</returns>
        public override string ToString()
        {
            // Returns null when Text is null rather than throwing.
            return Text?.ToString();
        }
    }
}
