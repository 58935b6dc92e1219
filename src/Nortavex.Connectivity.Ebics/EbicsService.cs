/*
 * Wraps an EBICS contact and a file-based security medium, both built from one connector
 * configuration, so callers can send data uploads (BTU), download order status and statements
 * (BTD), run the key orders INI, HIA and HPB, and get back updated XML configuration plus
 * security-file bytes. The constructor loads the contact from the configured XML, writes the
 * configured security bytes to a file named by the contact's medium id in the temporary directory,
 * then selects and authenticates the medium from that file. Data orders go through SendOrder,
 * which traces the transaction and turns error classes into EbicsException, while key orders go
 * through GetConfigurationChangeResponse, which rereads that file and reserializes the contact.
 * The file is shared state for several methods and stays on disk until Dispose releases the medium
 * and deletes it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Subsembly.EBICS;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// Owns a temporary key file on disk, so each instance must be disposed to release the medium
    /// and remove that file.
    /// </summary>
    public class EbicsService : IEbicsService, IDisposable
    {
        private readonly IEbicsConnectorConfiguration connectorConfiguration;

        private readonly EbicsContact ebicsContact;
        private readonly IEbicsSecurityMedium ebicsSecurityMedium;
        /// <summary>
        /// Also the file name of the temporary key file, so the constructor, Dispose and every
        /// method that rereads the file build the same path from it.
        /// </summary>
        private readonly string ebicsSecurityMediumId;
        private readonly string temporaryFilesDirectoryPath;

        /// <summary>
        /// The contact has to be loaded first because the medium id, and so the key file name,
        /// comes from it; if CreateSecurityMedium throws, no instance exists to dispose, which is
        /// why that method cleans up after itself.
        /// </summary>
        public EbicsService(IEbicsConnectorConfiguration connectorConfiguration, string temporaryFilesDirectoryPath)
        {
            this.temporaryFilesDirectoryPath = temporaryFilesDirectoryPath;
            this.connectorConfiguration = connectorConfiguration;
            ebicsContact = GetContact(this.connectorConfiguration);
            ebicsSecurityMediumId = ebicsContact.SecurityMediumID;
            ebicsSecurityMedium =
                CreateSecurityMedium(connectorConfiguration, ebicsSecurityMediumId,
                    temporaryFilesDirectoryPath);
        }

        /// <summary>
        /// Releases the medium before deleting the file it was selected from, then deletes the file
        /// only if it is still there, so a second call does not fail on a missing file.
        /// </summary>
        public void Dispose()
        {
            ebicsSecurityMedium?.Release();

            var securityFilePath = Path.Combine(temporaryFilesDirectoryPath, ebicsSecurityMediumId);
            if (File.Exists(securityFilePath))
            {
                File.Delete(securityFilePath);
            }
        }

        public string UploadOrder(byte[] data, EbicsOrderType orderType, string fileName)
        {
            // Both a missing entry and an entry mapped to null end in the same EbicsException with
            // symbolic name UnsupportedOrderType, before anything is sent.
            var orderTypeMapping = (connectorConfiguration.OrderTypeMappings.TryGetValue(orderType, out var mapping) ? mapping : null) ?? throw new EbicsException(false, "UnsupportedOrderType", "UnsupportedOrderType");

            var ebicsOrder = new EbicsOrder
            {
                Upload = true,
                Service = GetEbicsService(orderTypeMapping),
                AdminOrderType = "BTU",
                OrderData = new EbicsDataBuffer(data)
            };

            // The BTU parameters reuse the same service object as the order, so both carry
            // identical message name, version, scope and options.
            ebicsOrder.OrderParams = new EbicsBTUOrderParams
            {
                Service = ebicsOrder.Service,
                FileName = fileName
            };
            ts.TraceEvent(TraceEventType.Verbose, 0, $"Uploading order {orderTypeMapping}");
            SendOrder(ebicsContact, ebicsOrder, ebicsSecurityMedium);
            // Read only after SendOrder returns without throwing, so this is whatever OrderID the
            // order holds once the send has completed.
            return ebicsOrder.OrderID;
        }

        /// <summary>
        /// Builds the BTF service description from one configured mapping, sending every configured
        /// field through GetEbicsServiceParameterValue.
        /// </summary>
        private Subsembly.EBICS.EbicsService GetEbicsService(EbicsBtfParameter orderTypeMapping)
        {
            return new Subsembly.EBICS.EbicsService("Service")
            {
                MsgName = GetEbicsServiceParameterValue(orderTypeMapping.MsgName),
                MsgVersion = GetEbicsServiceParameterValue(orderTypeMapping.MsgVersion),
                Scope = GetEbicsServiceParameterValue(orderTypeMapping.Scope),
                ServiceName = GetEbicsServiceParameterValue(orderTypeMapping.ServiceName),
                ServiceOption = GetEbicsServiceParameterValue(orderTypeMapping.ServiceOption),
                ContainerType = GetEbicsServiceParameterValue(orderTypeMapping.ContainerType)
            };
        }

        /// <summary>
        /// Turns an empty string into null, so a field left as "" in configuration is treated the
        /// same as one not set.
        /// </summary>
        private string GetEbicsServiceParameterValue(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return null;
            }

            return value;
        }

        public byte[] DownloadOrderStatus(string orderId, EbicsOrderStatusType orderType)
        {
            // Looked up in the status mappings rather than the upload mappings; unknown or
            // null-mapped types throw UnsupportedOrderType.
            var orderTypeMapping = (connectorConfiguration.OrderStatusTypeMappings.TryGetValue(orderType, out var mapping) ? mapping : null) ?? throw new EbicsException(false, "UnsupportedOrderType", "UnsupportedOrderType");

            var ebicsOrder = new EbicsOrder
            {
                Upload = false,
                OrderID = orderId, // OrderId is only needed for DownloadOrderStatus
                Service = GetEbicsService(orderTypeMapping),
                AdminOrderType = "BTD"
            };

            ebicsOrder.OrderParams = new EbicsBTDOrderParams { Service = ebicsOrder.Service };
            ts.TraceEvent(TraceEventType.Verbose, 0, $"Downloading order status {orderTypeMapping} for order {orderId}");
            SendOrder(ebicsContact, ebicsOrder, ebicsSecurityMedium);
            // No data or a zero-length buffer gives null; otherwise the payload goes through
            // UnzipEbicsDataBuffer, which also handles payloads that are not ZIP archives.
            if (ebicsOrder.OrderData != null && ebicsOrder.OrderData.Length > 0)
            {
                return UnzipEbicsDataBuffer(ebicsOrder.OrderData);
            }

            return null;
        }

        /// <summary>
        /// Unlike DownloadOrderStatus, the payload is copied as received and never unzipped, and
        /// null is returned when the bank sends no data.
        /// </summary>
        public DownloadFinancialStatementResponse DownloadFinancialStatement(EbicsAccountStatementType orderType,
            DateTime fromDate, DateTime toDate)
        {
            var orderTypeMapping = (connectorConfiguration.AccountStatementTypeMappings.TryGetValue(orderType, out var mapping) ? mapping : null) ?? throw new EbicsException(false, "UnsupportedOrderType", "UnsupportedOrderType");

            var ebicsOrder = new EbicsOrder
            {
                Upload = false,
                Service = GetEbicsService(orderTypeMapping),
                AdminOrderType = "BTD"
            };

            // The date range is passed to the BTD parameters constructor; the same service object
            // as the order is attached.
            ebicsOrder.OrderParams =
                new EbicsBTDOrderParams(fromDate, toDate) {Service = ebicsOrder.Service};

            ts.TraceEvent(TraceEventType.Verbose, 0,
                $"Downloading financial statement {orderTypeMapping} from {fromDate:u} to {toDate:u}");
            SendOrder(ebicsContact, ebicsOrder, ebicsSecurityMedium);
            if (ebicsOrder.OrderData != null && ebicsOrder.OrderData.Length > 0)
            {
                var response = new DownloadFinancialStatementResponse();
                using (var orderStream = ebicsOrder.OrderData.OpenRead())
                {
                    using (var memory = new MemoryStream())
                    {
                        orderStream.CopyTo(memory);
                        response.Message = memory.ToArray();
                    }
                }

                // The message id is the order id as it stands after the send.
                response.MessageId = ebicsOrder.OrderID;

                return response;
            }
            return null;
        }

        /// <summary>
        /// Picks the return code to report; a business error beats anything technical because it is
        /// assigned last. Examples: technical non-error with no business code gives the technical
        /// code even though it is not an error; technical error plus business error gives the
        /// business code; two non-error codes give null; a null order gives null.
        /// </summary>
        private EbicsReturnCode GetErrorCode(EbicsOrder aOrder)
        {
            if (aOrder == null)
            {
                return null;
            }

            EbicsReturnCode errorCode = null;

            if (aOrder.TechnicalReturnCode != null)
            {
                if (aOrder.TechnicalReturnCode.Error || aOrder.BusinessReturnCode == null)
                {
                    errorCode = aOrder.TechnicalReturnCode;
                }
            }

            if (aOrder.BusinessReturnCode != null)
            {
                if (aOrder.BusinessReturnCode.Error)
                {
                    errorCode = aOrder.BusinessReturnCode;
                }
            }

            return errorCode;
        }

        /// <summary>
        /// A PrimeEbicsTransport is created here rather than inside the call so its
        /// RequestTimestamp can be read after the send and put in the response.
        /// </summary>
        public ConfigurationChangeResponse UploadIniOrder()
        {
            var transport = new PrimeEbicsTransport();

            var order = ebicsContact.SendUserKey(ebicsSecurityMedium, transport);
            return GetConfigurationChangeResponse(order, transport.RequestTimestamp, "INI");
        }

        /// <summary>
        /// Same pattern as UploadIniOrder, but sends the system keys and labels the response HIA.
        /// </summary>
        public ConfigurationChangeResponse UploadHiaOrder()
        {
            var transport = new PrimeEbicsTransport();
            var order = ebicsContact.SendSystemKeys(ebicsSecurityMedium, transport);

            return GetConfigurationChangeResponse(order, transport.RequestTimestamp, "HIA");
        }

        /// <summary>
        /// Shared tail of the key orders: throws for a null or unsuccessful order, otherwise
        /// returns the current key file bytes, the request timestamp and the contact serialized as
        /// UTF-8 XML.
        /// </summary>
        private ConfigurationChangeResponse GetConfigurationChangeResponse(EbicsOrder aOrder, DateTime requestTimestamp,
            string orderType)
        {
            if (aOrder == null)
            {
                // Only a null order is logged here; an unsuccessful order is reported solely
                // through the exception thrown below.
                ts.Error($"Failed to build {orderType} order for [{ebicsSecurityMedium.SecurityMediumID}]. Reason unknown.");
            }

            if (aOrder == null || !aOrder.Success)
            {
                // With a null order GetErrorCode returns null, so the exception falls back to the
                // generic ActionFailed code.
                throw HandleEbicsReturnCode(GetErrorCode(aOrder));
            }

            // The file is reread after the order so the returned bytes reflect whatever the medium
            // now holds on disk, not the bytes originally passed in.
            var securityFilePath = Path.Combine(temporaryFilesDirectoryPath, ebicsSecurityMediumId);
            var result = new ConfigurationChangeResponse
            {
                SecurityFile = File.ReadAllBytes(securityFilePath),
                Timestamp = requestTimestamp
            };
            using (var memory = new MemoryStream())
            {
                // Serialized with the version from the connector configuration, not with the
                // contact's own Version property.
                ebicsContact.Save(memory, (EbicsVersion)connectorConfiguration.EbicsVersion);
                result.XmlConfiguration = Encoding.UTF8.GetString(memory.ToArray());
            }


            return result;
        }

        /// <summary>
        /// Only builds the exception; callers throw it. A null return code maps to symbolic name
        /// ActionFailed, otherwise the code's symbolic name and its text are used.
        /// </summary>
        private EbicsException HandleEbicsReturnCode(EbicsReturnCode errorMessage)
        {
            if (errorMessage == null)
            {
                return new EbicsException(false, "ActionFailed", "Action failed");
            }

            return new EbicsException(false, errorMessage.SymbolicName, errorMessage.ToString());
        }

        /// <summary>
        /// The timestamp comes from the transport used for the send, so it is the time of the bank
        /// key download.
        /// </summary>
        public UploadHpbOrderResponse UploadHpbOrder()
        {
            var transport = new PrimeEbicsTransport();

            var order = ebicsContact.DownloadBankKeys(ebicsSecurityMedium, transport);
            // GetConfigurationChangeResponse already throws for a null or unsuccessful order, so
            // past this point only missing bank keys can still fail.
            var result = GetConfigurationChangeResponse(order, transport.RequestTimestamp, "HPB");

            // A successful order without both bank public keys is still treated as a failure,
            // reported with whatever return code GetErrorCode finds.
            if (order?.AuthenticationPubKeyInfo == null || order?.EncryptionPubKeyInfo == null)
            {
                throw HandleEbicsReturnCode(GetErrorCode(order));
            }

            return new UploadHpbOrderResponse
            {
                ConfigurationChange = result,
                AuthenticationPubKeyInfo = order.AuthenticationPubKeyInfo,
                EncryptionPubKeyInfo = order.EncryptionPubKeyInfo
            };
        }

        /// <summary>
        /// Stores the two bank keys in the contact without contacting the bank, then returns the
        /// new configuration; Timestamp is not set here and keeps its default.
        /// </summary>
        public ConfigurationChangeResponse AcceptBankKeys(EbicsPubKeyInfo authenticationPubKeyInfo,
            EbicsPubKeyInfo encryptionPubKeyInfo)
        {
            // Both keys are set between BeginUpdate and EndUpdate so the contact takes them as one
            // change.
            ebicsContact.BeginUpdate();
            ebicsContact.BankAuthenticationPubKey = authenticationPubKeyInfo;
            ebicsContact.BankEncryptionPubKey = encryptionPubKeyInfo;
            ebicsContact.EndUpdate();

            var result = new ConfigurationChangeResponse();
            using (var memory = new MemoryStream())
            {
                ebicsContact.Save(memory, (EbicsVersion)connectorConfiguration.EbicsVersion);
                result.XmlConfiguration = Encoding.UTF8.GetString(memory.ToArray());
            }

            // Read after serializing the contact, from the same temporary file the medium uses.
            var securityFilePath = Path.Combine(temporaryFilesDirectoryPath, ebicsSecurityMediumId);
            result.SecurityFile = File.ReadAllBytes(securityFilePath);

            return result;
        }

        /// <summary>
        /// Reports the user's signature key for the INI step, using the version the contact is
        /// configured with.
        /// </summary>
        public IniInfo GetIniInfo()
        {
            return new IniInfo
            {
                UserId = ebicsContact.UserID,
                PartnerId = ebicsContact.PartnerID,
                SignatureKeyInfo = GetPublicKeyInfo(ebicsContact.SignatureVersion)
            };
        }

        /// <summary>
        /// Reports the authentication and encryption keys for the HIA step, each looked up by the
        /// contact's configured version.
        /// </summary>
        public HiaInfo GetHiaInfo()
        {
            return new HiaInfo
            {
                UserId = ebicsContact.UserID,
                PartnerId = ebicsContact.PartnerID,
                AuthenticationKeyInfo = GetPublicKeyInfo(ebicsContact.AuthenticationVersion),
                EncryptionKeyInfo = GetPublicKeyInfo(ebicsContact.EncryptionVersion)
            };
        }

        /// <summary>
        /// Asks the medium for the public key of one version. When none exists, a result with empty
        /// byte arrays is returned instead of null, with Version and HashAlgorithm left at their
        /// defaults.
        /// </summary>
        private PublicKeyInfo GetPublicKeyInfo(EbicsSecurityCode code)
        {
            var publicKey = ebicsSecurityMedium.GetSecurityOperations(ebicsContact).GetPubKey(code);

            if (publicKey == null)
            {
                return new PublicKeyInfo
                {
                    Exponent = Array.Empty<byte>(),
                    Modulus = Array.Empty<byte>(),
                    Hash = Array.Empty<byte>()
                };
            }

            return new PublicKeyInfo
            {
                Version = (PrimeEbicsSecurityCode) code,
                Exponent = publicKey.Exponent.ToArray(),
                Modulus = publicKey.Modulus.ToArray(),
                Hash = publicKey.GetPubKeyDigest(false).ToArray(),
                HashAlgorithm = publicKey.PubKeyDigestAlgorithm
            };
        }

        /// <summary>
        /// Sends one data order and maps the returned error class: below ErrorNone nothing is
        /// reported, ErrorNone and ErrorBank only log the return code, and ErrorParam or higher
        /// throws. The comparisons rely on the ordering of the EbicsErrorClass values.
        /// </summary>
        private void SendOrder(EbicsContact aContact, EbicsOrder aOrder, IEbicsSecurityMedium aSecMedium)
        {
            // Starts one step below ErrorNone; Send or the catch block overwrites it before any
            // check.
            var ret = EbicsErrorClass.ErrorNone - 1;
            string exceptionMessage = null;
            try
            {
                // A new plain EbicsTransport is used per send; unlike the key orders, no request
                // timestamp is read back.
                ret = aContact.Send(aOrder, aSecMedium, new EbicsTransport());
            }
            catch (Exception exception)
            {
                // The exception message is kept as fallback text for the EbicsException built
                // below when the order carries no return code.
                exceptionMessage = exception.Message;
                ts.Error(exception, "Unexpected Ebics error");
                ret = EbicsErrorClass.ErrorIntern;
            }
            finally
            {
                // The transaction trace is logged at Information for ErrorBank and above,
                // otherwise at Verbose; a failure while tracing is logged and swallowed so it
                // cannot replace the send result or its exception.
                try
                {
                    var lTransactionTrace = aOrder.TransactionTraceText;
                    if (ret >= EbicsErrorClass.ErrorBank)
                    {
                        ts.Information(lTransactionTrace);
                    }
                    else
                    {
                        ts.Verbose(lTransactionTrace);
                    }
                }
                catch (Exception ex2)
                {
                    ts.Error("Failed to trace EBICS transaction: " + ex2.Message);
                }
            }

            if (ret >= EbicsErrorClass.ErrorNone)
            {
                var errorCode = GetErrorCode(aOrder);

                if (ret >= EbicsErrorClass.ErrorParam)
                {
                    // Marked technical only when the class is exactly ErrorParam; every higher
                    // class throws as non-technical.
                    var isTechnical = ret == EbicsErrorClass.ErrorParam;
                    var symbolicName = errorCode?.SymbolicName ?? "UnknownError";
                    // Text falls back from the return code, to the caught exception message, to
                    // "Unknown error".
                    var fullName = errorCode?.ToString() ?? exceptionMessage ?? "Unknown error";

                    throw new EbicsException(isTechnical, symbolicName, fullName);
                }

                // For the classes that do not throw, a return code found on the order is only
                // logged: Information for ErrorNone, Warning for ErrorBank.
                if (errorCode != null)
                {
                    if (ret == EbicsErrorClass.ErrorNone)
                    {
                        ts.Information(errorCode.SymbolicName);
                    }

                    if (ret == EbicsErrorClass.ErrorBank)
                    {
                        ts.Warning(errorCode.SymbolicName);
                    }
                }
            }
        }

        /// <summary>
        /// Writes the configured security bytes to the temporary directory, creating it if needed
        /// and overwriting any file of the same name, then selects that file and authenticates with
        /// the configured PIN.
        /// </summary>
        private IEbicsSecurityMedium CreateSecurityMedium(IEbicsConnectorConfiguration connector,
            string securityMediumId,
            string temporaryFilesDirectoryPath)
        {
            IEbicsSecurityMedium secMedium = new EbicsSecurityMediumFileSMB();

            if (!Directory.Exists(temporaryFilesDirectoryPath))
                Directory.CreateDirectory(temporaryFilesDirectoryPath);

            var fullName = Path.Combine(temporaryFilesDirectoryPath, securityMediumId);
            File.WriteAllBytes(fullName, connector.SecurityFile);
            // On any failure the medium is released and the key file removed before throwing, since
            // the caller never gets a reference to release it.
            if (!secMedium.Select(fullName))
            {
                var errMsg = "Sicherheitsmedium nicht gefunden: " +
                             EbicsSecurityMediumError.GetErrorText(EbicsSecurityMediumType.SMByteArray, securityMediumId,
                                 secMedium.LastError);
                ts.TraceEvent(TraceEventType.Error, 1, errMsg);
                secMedium.Release();
                File.Delete(fullName);
                // A selection failure throws a plain Exception whose message is
                // EbicsInvalidSecurityMedium, while a PIN failure below throws EbicsException with
                // InvalidPassword.
                throw new Exception("EbicsInvalidSecurityMedium");
            }

            // The PIN is turned from a SecureString into a plain string only for this call.
            if (!secMedium.Authenticate(EbicsContactUtils.SecureStringToString(connector.Pin)))
            {
                var errorMsg = "PIN-Fehler: " +
                               EbicsSecurityMediumError.GetErrorText(EbicsSecurityMediumType.SMByteArray,
                                   securityMediumId, secMedium.LastError);
                ts.TraceEvent(TraceEventType.Error, 1, errorMsg);
                secMedium.Release();
                File.Delete(fullName);
                throw new EbicsException(false, "InvalidPassword");
            }

            return secMedium;
        }

        /// <summary>
        /// Returns the payload unpacked when it is a ZIP archive and as raw bytes otherwise. With
        /// several entries the last one ending in .xml or .v11 (any case) wins, because the loop
        /// keeps overwriting; for entries a.txt, b.xml, c.V11 it takes c.V11, and with no match or
        /// a single entry it takes the first.
        /// </summary>
        private static byte[] UnzipEbicsDataBuffer(EbicsDataBuffer b)
        {
            using (var orderStream = b.OpenRead())
            {
                try
                {
                    // leaveOpen is true so the catch block can still read the underlying stream
                    // after the archive is disposed.
                    using (var archive = new ZipArchive(orderStream, ZipArchiveMode.Read, true))
                    {
                        ZipArchiveEntry entry = null;
                        var entryNames = new System.Collections.Generic.List<string>();
                        if (archive.Entries.Count > 1)
                        {
                            foreach (var e in archive.Entries)
                            {
                                entryNames.Add(e.FullName);
                                if (e.FullName.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) ||
                                    e.FullName.EndsWith(".v11", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    entry = e;
                                }
                            }
                        }

                        if (entry == null)
                        {
                            // An archive with no entries makes First throw, which lands in the
                            // catch block and returns the raw bytes.
                            entry = archive.Entries.First();
                        }

                        if (archive.Entries.Count > 1)
                        {
                            ts.TraceEvent(TraceEventType.Information, 0,
                                $"Received ZIP-file. Contains multiple files: {string.Join(",", entryNames.ToArray())}. Processing {entry.FullName}");
                        }
                        else
                        {
                            ts.TraceEvent(TraceEventType.Verbose, 0, $"Received ZIP-file. Contains single file: {entry.FullName}");
                        }

                        using (var zipstream = entry.Open())
                        {
                            using (var memory = new MemoryStream())
                            {
                                zipstream.CopyTo(memory);
                                return memory.ToArray();
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    //File is not zipped and cant be unzipped
                    ts.TraceEvent(TraceEventType.Verbose, 0, $"Received text file");
                    // Rewinds because the ZIP attempt may have read part of the stream; on a
                    // stream that cannot seek, copying continues from where that attempt stopped.
                    if (orderStream.CanSeek)
                    {
                        orderStream.Position = 0;
                    }

                    using (var memory = new MemoryStream())
                    {
                        orderStream.CopyTo(memory);
                        return memory.ToArray();
                    }
                }
            }
        }

        /// <summary>
        /// Creates and loads the contact from the configured XML, decoded as UTF-8, with the
        /// configured EBICS version used for both steps.
        /// </summary>
        private static EbicsContact GetContact(IEbicsConnectorConfiguration connector)
        {
            var contact = new EbicsContact((EbicsVersion)connector.EbicsVersion);
            using (var memory = new MemoryStream(Encoding.UTF8.GetBytes(connector.XmlConfiguration)))
            {
                contact.Load(memory, (EbicsVersion)connector.EbicsVersion);
            }

            return contact;
        }

        /// <summary>
        /// Changes only local state: takes the current key file bytes and local time, sets the
        /// contact's version to H005, and returns the serialized configuration; nothing is sent to
        /// the bank.
        /// </summary>
        public ConfigurationChangeResponse UpdateToH005()
        {
            var response = new ConfigurationChangeResponse();

            var securityFilePath = Path.Combine(temporaryFilesDirectoryPath, ebicsSecurityMediumId);
            response.SecurityFile = File.ReadAllBytes(securityFilePath);
            response.Timestamp = DateTime.Now;

            ebicsContact.Version = EbicsVersion.H005;

            using (var memory = new MemoryStream())
            {
                ebicsContact.Save(memory, (EbicsVersion)connectorConfiguration.EbicsVersion);
                response.XmlConfiguration = Encoding.UTF8.GetString(memory.ToArray());
            }

            return response;
        }

        /// <summary>
        /// Builds a text report of the contact, its public keys, the medium state and its private
        /// keys for diagnostics. Each key is checked in its own try block, so a missing key adds an
        /// error line and the report goes on.
        /// </summary>
        public string CheckConnectorConfigurationState()
        {
            var result = new StringBuilder();
            result.AppendLine(
                $"Version: [{ebicsContact.Version}], UserId:[{ebicsContact.UserID}], HaveBankKeys:[{ebicsContact.HaveBankKeys}], HaveUserKeys:[{ebicsContact.HaveUserKeys}]");

            var bankPublicKeys = new System.Collections.Generic.Dictionary<string, EbicsPubKeyInfo>();
            bankPublicKeys.Add(nameof(ebicsContact.BankAuthenticationPubKey), ebicsContact.BankAuthenticationPubKey);
            bankPublicKeys.Add(nameof(ebicsContact.BankEncryptionPubKey), ebicsContact.BankEncryptionPubKey);
            bankPublicKeys.Add(nameof(ebicsContact.UserAuthenticationPubKey), ebicsContact.UserAuthenticationPubKey);
            bankPublicKeys.Add(nameof(ebicsContact.UserEncryptionPubKey), ebicsContact.UserEncryptionPubKey);
            bankPublicKeys.Add(nameof(ebicsContact.UserSignaturePubKey), ebicsContact.UserSignaturePubKey);

            result.AppendLine();
            result.AppendLine("EBICS public keys:");

            foreach (var keyInfoKey in bankPublicKeys)
            {
                try
                {
                    // A null key throws on ModulusBitLength, which lands in the catch below and is
                    // reported as having no public key.
                    result.AppendLine(
                        $"{keyInfoKey.Key} Length:{keyInfoKey.Value.ModulusBitLength}, Valid:{keyInfoKey.Value.ValidateKeys()}");
                }
                catch (Exception e)
                {
                    result.AppendLine($@"!ERROR! ebicsContact.{keyInfoKey}. No public Key");
                    result.AppendLine(e.Message);
                }
            }

            result.AppendLine();
            result.AppendLine($"SecurityMedium.State: {ebicsSecurityMedium.State}.");

            result.AppendLine();
            result.AppendLine("EBICS private keys:");

            IEbicsSecurityMediumPrivKeys privKeyMedium;
            try
            {
                // A medium that does not implement the private-key interface throws
                // InvalidCastException here, and the report is returned early without the
                // private-key sections.
                privKeyMedium = (IEbicsSecurityMediumPrivKeys)ebicsSecurityMedium;
            }
            catch (Exception e)
            {
                result.AppendLine($"!ERROR! no {nameof(IEbicsSecurityMediumPrivKeys)} in {nameof(ebicsSecurityMedium)}.");
                result.AppendLine(e.Message);
                return result.ToString();
            }

            // The three security codes whose private keys the report checks; the line also prints
            // the code the medium actually returns.
            var privateKeyIdentifiers = new EbicsSecurityCode[]
            {
                EbicsSecurityCode.E002, EbicsSecurityCode.X002, EbicsSecurityCode.A006
            };
            foreach (var privateKeyIdentifier in privateKeyIdentifiers)
            {
                try
                {
                    var privKey = privKeyMedium.GetPrivKey(ebicsContact, privateKeyIdentifier);
                    result.AppendLine(
                        $"Private key for [{privateKeyIdentifier}]. Actual code:{privKey.SecurityCode}, Length:[{privKey.KeyLength * 8}]");
                }
                catch (Exception e)
                {
                    result.AppendLine($@"!ERROR! {nameof(ebicsSecurityMedium)}.{privateKeyIdentifier}. No private Key");
                    result.AppendLine(e.Message);
                }
            }

            result.AppendLine();
            result.AppendLine($@"EBICS private keys storage:");

            // Failures while reading the key file's internals are added to the report instead of
            // propagating.
            try
            {
                result.AppendLine(AccessUserDataKeysByReflection());
            }
            catch (Exception e)
            {
                result.AppendLine($@"!Failed to AccessUserDataKeysByReflection");
                result.AppendLine(e.Message);
            }

            return result.ToString();
        }

        /// <summary>
        /// Lists the key number and key type of every user key in the medium's key file, reached
        /// through the private field m_aKeyFile by reflection. A medium of another type, or a
        /// missing field, throws; CheckConnectorConfigurationState catches that.
        /// </summary>
        private string AccessUserDataKeysByReflection()
        {
            StringBuilder result = new StringBuilder();
            var smb = (EbicsSecurityMediumFileSMB)ebicsSecurityMedium;
            var keyFileInfo = typeof(EbicsSecurityMediumFileSMB).GetField("m_aKeyFile", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);

            var keyFile = (Subsembly.Crypto.CryKeyFile)keyFileInfo.GetValue(smb);
            for (int i = 0; i < keyFile.UserDatas.Count; i++)
            {
                var userData = keyFile.UserDatas[i];
                for (int j = 0; j < userData.UserKeys.Count; j++)
                {
                    var keyFileKey = userData.UserKeys[j];
                    result.AppendLine($"keyFileKey[{i}][{j}]: KeyNumber:{keyFileKey.KeyNumber}, KeyType:{keyFileKey.KeyType}");
                }
            }
            return result.ToString();
        }

        /// <summary>
        /// One static trace source shared by every instance and by the static helpers such as
        /// UnzipEbicsDataBuffer.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Financials.Processing");
    }
}
