/*
 * Declares a disposable source for a data file held at a temporary path, with Load, LoadNext and
 * Confirm steps and a flag for reading existing data.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
    using System;

    public interface IRetrieveDataFile : IDisposable
    {
        void Confirm();
        void Load();
        void LoadNext();
        bool ReadExistingData { get; }
        string TemporaryFilePath { get; }
    }
}
