using System.Collections.Generic;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Represents search view interface
    /// </summary>
    public interface ISearchView
    {
        /// <summary>
        /// Initializes an instance of the <see cref="ISearchView"/> class.
        /// </summary>
        /// <param name="caption">Search view caption</param>
        /// <param name="suggestions">Search suggestions</param>
        void Init(string caption, IEnumerable<SearchItem> suggestions);

        /// <summary>
        /// Shows the search form.
        /// </summary>
        void Show();
    }
}
