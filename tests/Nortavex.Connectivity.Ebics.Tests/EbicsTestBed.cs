/*
 * Gives each test its own key and bank area: a unique root folder with a temp subfolder for the
 * connector's files and a bank folder for the transport. The SUBSEMBLY_EBICS_BANK_FOLDER
 * environment variable points at the bank folder until Dispose restores the value found at
 * construction. Because the variable is process-wide, the assembly turns off parallel tests, and
 * nested beds must be disposed in reverse order. Helpers build standard creator params and
 * configurations, hand out a configuration from one shared key exchange, and read the saved
 * contact back.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security;
using System.Text;
using Subsembly.EBICS;
using Xunit;

// The bank folder is named by a process-wide environment variable.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Nortavex.Connectivity.Ebics.Tests
{
    /// <summary>
    /// A temporary directory for the connector's key files and a bank folder that the Subsembly
    /// stand-in's transport uses (named by SUBSEMBLY_EBICS_BANK_FOLDER).
    /// </summary>
    internal sealed class EbicsTestBed : IDisposable
    {
        /// <summary>
        /// Every key file created from CreateParams is locked with this PIN, and tests reopen key
        /// files with it.
        /// </summary>
        public const string Pin = "4711-pin";
        private const string BankFolderVariable = "SUBSEMBLY_EBICS_BANK_FOLDER";

        private readonly string root = Path.Combine(Path.GetTempPath(), "ebics-tests-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Read when the bed is constructed, so Dispose puts back whatever was set before,
        /// including an enclosing bed's folder.
        /// </summary>
        private readonly string previousBankFolder = Environment.GetEnvironmentVariable(BankFolderVariable);

        public EbicsTestBed()
        {
            // Only the bank folder is created here; the temp path is left to the code under test.
            TemporaryPath = Path.Combine(root, "temp");
            BankFolder = Path.Combine(root, "bank");
            Directory.CreateDirectory(BankFolder);
            Environment.SetEnvironmentVariable(BankFolderVariable, BankFolder);
        }

        public string TemporaryPath { get; }
        public string BankFolder { get; }

        /// <summary>
        /// Appends the text one char at a time, because the params and configuration take PINs as
        /// SecureString.
        /// </summary>
        public static SecureString Secure(string text)
        {
            var secure = new SecureString();
            foreach (var c in text)
                secure.AppendChar(c);
            return secure;
        }

        /// <summary>
        /// The values are valid together, so tests change one field to provoke a rejection. The
        /// version defaults to H005, and the upgrade test passes H004.
        /// </summary>
        public PrimeEbicsConnectorCreatorParams CreateParams(PrimeEbicsVersion version = PrimeEbicsVersion.H005)
        {
            return new PrimeEbicsConnectorCreatorParams
            {
                ContactName = "Test bank",
                TemporaryFilesDirectoryPath = TemporaryPath,
                Filename = "user.smb",
                Password = Secure(Pin),
                HostId = "TESTHOST",
                UriString = "https://127.0.0.1/ebics",
                UserId = "USER1",
                PartnerId = "PARTNER1",
                EbicsVersion = version,
                AuthenticationVersion = PrimeEbicsSecurityCode.X002,
                EncryptionVersion = PrimeEbicsSecurityCode.E002,
                SignatureVersion = PrimeEbicsSecurityCode.A006,
                OrderTypeMappings = new Dictionary<EbicsOrderType, EbicsBtfParameter>
                {
                    { EbicsOrderType.pain001, new EbicsBtfParameter("pain.001", "09") { ServiceName = "SCT", Scope = "CH", ContainerType = "" } }
                },
                OrderStatusTypeMappings = new Dictionary<EbicsOrderStatusType, EbicsBtfParameter>
                {
                    { EbicsOrderStatusType.pain002, new EbicsBtfParameter("pain.002", "10") { ServiceName = "PSR", Scope = "CH" } }
                },
                AccountStatementTypeMappings = new Dictionary<EbicsAccountStatementType, EbicsBtfParameter>
                {
                    { EbicsAccountStatementType.camt053, new EbicsBtfParameter("camt.053", "04") { ServiceName = "EOP", Scope = "CH" } }
                },
                CertificateThumbprint = "00",
                BankName = "Test bank"
            };
        }

        public EbicsConnectorConfiguration CreateConfiguration()
        {
            return new EbicsConnectorConfiguration(CreateParams());
        }

        /// <summary>
        /// A configuration after INI, HIA, HPB and the acceptance of the bank keys, as the program
        /// runs them, with this bed's bank folder holding the bank's side of it. The key exchange
        /// runs once per test run (RSA key generation is slow under Mono); each bed gets a copy of
        /// the bank folder, and the configuration is shared (tests only read it).
        /// </summary>
        public EbicsConnectorConfiguration CreateInitialisedConfiguration()
        {
            // Lazy runs the key exchange on first use only; later calls reuse its bed and
            // configuration.
            var template = InitialisedTemplate.Value;
            // Building the template created its own bed, which left the variable on the template's
            // folder, so it is pointed back at this bed before the copy.
            Environment.SetEnvironmentVariable(BankFolderVariable, BankFolder);
            CopyDirectory(template.Item1.BankFolder, BankFolder);
            // Every caller gets the same configuration object, so a test that changed it would
            // affect later tests.
            return template.Item2;
        }

        private static readonly Lazy<Tuple<EbicsTestBed, EbicsConnectorConfiguration>> InitialisedTemplate =
            new Lazy<Tuple<EbicsTestBed, EbicsConnectorConfiguration>>(() =>
            {
                var bed = new EbicsTestBed();
                // The template bed outlives every test and is removed only when the process exits.
                AppDomain.CurrentDomain.ProcessExit += (sender, e) => bed.Dispose();
                var configuration = bed.CreateConfiguration();
                configuration.SendIniToBank(bed.TemporaryPath);
                configuration.SendHiaToBank(bed.TemporaryPath);
                configuration.DownloadBankKeys(bed.TemporaryPath);
                configuration.AcceptBankKeys(bed.TemporaryPath);
                return Tuple.Create(bed, configuration);
            });

        /// <summary>
        /// Creates the target first, then copies files with overwrite and recurses into subfolders.
        /// </summary>
        private static void CopyDirectory(string source, string target)
        {
            Directory.CreateDirectory(target);
            foreach (var file in Directory.GetFiles(source))
                File.Copy(file, Path.Combine(target, Path.GetFileName(file)), true);
            foreach (var directory in Directory.GetDirectories(source))
                CopyDirectory(directory, Path.Combine(target, Path.GetFileName(directory)));
        }

        public static EbicsContact LoadContact(string xmlConfiguration)
        {
            // After Load, tests read the version stored in the XML, such as H005, not the H000
            // given here.
            var contact = new EbicsContact(EbicsVersion.H000);
            using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(xmlConfiguration)))
            {
                contact.Load(stream, EbicsVersion.H000);
            }
            return contact;
        }

        /// <summary>
        /// Writes the content to BankFolder/download/&lt;messageName&gt;/&lt;fileName&gt; and
        /// returns that path.
        /// </summary>
        public string PutDownload(string messageName, string fileName, byte[] content)
        {
            var folder = Path.Combine(BankFolder, "download", messageName);
            Directory.CreateDirectory(folder);
            var path = Path.Combine(folder, fileName);
            File.WriteAllBytes(path, content);
            return path;
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable(BankFolderVariable, previousBankFolder);
            // The variable is restored first, so a failing delete does not leave it pointing at
            // this bed; IOException from the delete is ignored.
            try
            {
                Directory.Delete(root, true);
            }
            catch (IOException)
            {
            }
        }
    }
}
