/*
 * Generic asynchronous contract that reads a TSource into a TData.
 */
using System.Threading.Tasks;

namespace Nortavex.Business.QRCode
{
    public interface IQRCodeReader<TSource, TData>
    {
        Task<TData> Read(TSource source);
    }
}
