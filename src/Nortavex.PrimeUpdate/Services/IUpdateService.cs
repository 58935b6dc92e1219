/*
 * Contract for running an update with one kind of update data.
 */
using System.Threading.Tasks;

namespace Nortavex.PrimeUpdate.Services
{
    public interface IUpdateService<TUpdateData> where TUpdateData : UpdateDataInfo
    {
        Task Update(TUpdateData data);
    }
}
