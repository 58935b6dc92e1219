/*
 * Byte-backed order, status and statement enums serve as mapping dictionary keys and are written
 * to and read from configuration XML as their numeric values; EbicsTransactionType uses explicit
 * values with gaps.
 */
namespace Nortavex.Connectivity.Ebics
{
    public enum EbicsTransactionType
    {
        Unknown = 0,
        Pain001 = 1,
        Dta = 2,
        Ezag = 3,
        PaymentStatus = 10,
        Pain002 = 11,
        AccountStatement = 20,
        Besr = 21,
        Camt52 = 22,
        Camt53 = 23,
        Camt54 = 24
    }

    public enum EbicsOrderType : byte
    {
        none,
        pain001
    }

    public enum EbicsOrderStatusType : byte
    {
        none,
        pain002,
        dtaProcessingLog
    }

    public enum EbicsAccountStatementType : byte
    {
        none,
        camt052,
        camt053,
        camt054
    }
}
