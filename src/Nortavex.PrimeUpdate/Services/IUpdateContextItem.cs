/*
 * An item opened from the update context, with indexed properties, saving, file import and folder
 * export.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.PrimeUpdate.Services
{
    public interface IUpdateContextItem : IDisposable
    {
        object this[string propertyName] { get; set; }

        Task Save();

        Task Import(string file);

        Task Export(string folderName);
    }
}
