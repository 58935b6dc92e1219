// Stand-in for the Subsembly EBICS client library (no registry serves it): one EBICS order with
// its data and the bank's answer.
namespace Subsembly.EBICS
{
    public class EbicsOrder
    {
        internal EbicsTrace Trace { get; } = new EbicsTrace();

        public bool Upload { get; set; }
        public EbicsService Service { get; set; }
        /// <summary>The order type sent to the bank (BTU, BTD, INI, HIA, HPB).</summary>
        public string AdminOrderType { get; set; }
        public EbicsOrderParams OrderParams { get; set; }
        public EbicsDataBuffer OrderData { get; set; }
        /// <summary>Set by the bank's answer; for a download it may be given beforehand.</summary>
        public string OrderID { get; set; }

        public EbicsReturnCode TechnicalReturnCode { get; set; }
        public EbicsReturnCode BusinessReturnCode { get; set; }

        /// <summary>True once the bank has answered and neither return code is an error.</summary>
        public bool Success =>
            TechnicalReturnCode != null && !TechnicalReturnCode.Error &&
            (BusinessReturnCode == null || !BusinessReturnCode.Error);

        public string TransactionTraceText => Trace.ToString();
    }

    /// <summary>The HPB order: the bank's public keys come back with it.</summary>
    public class EbicsHPBOrder : EbicsOrder
    {
        public EbicsPubKeyInfo AuthenticationPubKeyInfo { get; set; }
        public EbicsPubKeyInfo EncryptionPubKeyInfo { get; set; }
    }
}
