using System;
using System.Collections.Generic;

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// Class that represents the mapping between the EBICS .BTF parameters and Prime order types.
    /// </summary>
    public class EbicsBtfParameter
    {
        /// <summary>
        /// EBICS container type, e.g. "ZIP"
        /// </summary>
        public string ContainerType;

        /// <summary>
        /// Either C52, C53, C54, PSR, DTA, ESR, CDD, CDB, or XYZ (for user-defined formats).This field is optional.
        /// </summary>
        public string MsgName;

        /// <summary>
        /// A string indicating the message version, e.g. "01".
        /// Must not be 00.⇥ This field is optional.
        /// </summary>
        public string MsgVersion;

        /// <summary>
        /// EBICS order data scope, e.g. "CH".
        /// </summary>
        public string Scope;

        /// <summary>
        /// EBICS SVC element: Service name, e.g. "STA", "EOP", etc.
        /// </summary>
        public string ServiceName;

        /// <summary>
        /// EBICS SVC element: Service variation, e.g. "TEL"
        /// </summary>
        public string ServiceOption;

        /// <summary>
        /// Initializes a new instance of the <see cref="EbicsBtfParameter"/> class.
        /// </summary>
        public EbicsBtfParameter()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="EbicsBtfParameter"/> class.
        /// </summary>
        public EbicsBtfParameter(string msgName, string msgVersion)
        {
            this.MsgName = msgName;
            this.MsgVersion = msgVersion;
        }
    }

    /// <summary>
    /// The contact creator parameters, extended with the settings this connector stores. Filename
    /// and TemporaryFilesDirectoryPath must name an existing security medium file, which the
    /// configuration constructor reads and then deletes.
    /// </summary>
    public class PrimeEbicsConnectorCreatorParams : EbicsContactCreatorParams
    {
        /// <summary>
        /// Specifies the mapping between <see cref="EbicsOrderType"/> and <see cref="EbicsBtfParameter"/>
        /// </summary>
        public Dictionary<EbicsOrderType, EbicsBtfParameter> OrderTypeMappings;

        /// <summary>
        /// Specifies the mapping between <see cref="EbicsOrderStatusType"/> and <see cref="EbicsBtfParameter"/>
        /// </summary>
        public Dictionary<EbicsOrderStatusType, EbicsBtfParameter> OrderStatusTypeMappings;

        /// <summary>
        /// Specifies the mapping between <see cref="EbicsAccountStatementType"/> and <see cref="EbicsBtfParameter"/>
        /// </summary>
        public Dictionary<EbicsAccountStatementType, EbicsBtfParameter> AccountStatementTypeMappings;

        /// <summary>
        /// Gets or sets the certificate thumbprint.
        /// </summary>
        public string CertificateThumbprint;

        /// <summary>
        /// Gets the bank name
        /// </summary>
        public string BankName;

        /// <summary>
        /// Sets the date of the first payment order
        /// </summary>
        public DateTime PaymentOrderStartDate;
    }
}
