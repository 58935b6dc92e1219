/*
 * Holds a BusinessItemCountInfo together with its BusinessItemCountValueInfo.
 */
namespace Nortavex.Business.Common
{
    internal class BusinessItemCountItemInfo
    {
        public BusinessItemCountInfo Info { get; set; }
        public BusinessItemCountValueInfo Value { get; set; }
    }
}
