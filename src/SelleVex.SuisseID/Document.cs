/*
 * Wraps one native PDF library object per instance so that callers can open, sign, save and close
 * PDF documents through P/Invoke calls into PdfSecureAPI.dll. Before the first handle is created,
 * the constructor runs a process-wide initialization. It extracts the platform-specific native
 * DLLs from embedded resources, adds their folder to the DLL search path, initializes the library,
 * sets a license key and registers termination at process exit. Each instance passes its handle to
 * every native call, and Dispose or the finalizer destroys that handle. Session helpers set string
 * or byte properties first and only then begin the session, and the native side reports failures
 * as false results whose details can be read from ErrorCode and ErrorMessage.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace SelleVex.SuisseID
{
    /// <summary>
    /// PDF document
    /// </summary>
    public class Document : IDisposable
    {
        /// <summary>
        /// Native object returned by PdfSecureCreateObject and passed to every instance call. It is
        /// zero after disposal.
        /// </summary>
        internal IntPtr handle;
        /// <summary>
        /// Shared by all instances so that concurrent constructors run the one-time setup under a
        /// single lock.
        /// </summary>
        internal static object initLock = new object();
        /// <summary>
        /// Becomes true only after the whole setup sequence in Initialize has finished.
        /// </summary>
        internal static bool initialized = false;

        /// <summary>
        /// Check if the current process is 64-bit
        /// </summary>
        /// <returns>True if process is 64-bit</returns>
        internal static bool Is64bit()
        {
            // An 8-byte pointer means a 64-bit process, which selects both the x64 resource name
            // and the x64 folder; otherwise x86 is used.
            return IntPtr.Size == 8;
        }

        /// <summary>
        /// Import SetDllDirectory
        /// </summary>
        /// <param name="path">Path to add</param>
        /// <returns>True when succeeded</returns>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        static extern bool SetDllDirectory(string path);

        /// <summary>
        /// Extract native dll from resources
        /// </summary>
        /// <param name="name">Name of dll without prefix, path and suffix</param>
        internal static string ExtractDll(String name)
        {
            string platform;
            // The platform string is used twice: as part of the resource name and as the name of
            // the destination subfolder.
            platform = (Is64bit() ? "x64" : "x86");

            string dll;
            // For example, name "PdfSecureAPI" in a 64-bit process gives the resource
            // "SuisseIDNET.win_x64.PdfSecureAPI.dll".
            dll = string.Format("SuisseIDNET.win_{0}.{1}.dll", platform, name);

            String dstFolder;
            try
            {
                // The preferred destination is a platform subfolder of the user's temp path, so
                // both DLLs for one platform land in the same folder.
                dstFolder = Path.Combine(Path.GetTempPath(), platform);
                if (!Directory.Exists(dstFolder)) { Directory.CreateDirectory(dstFolder); }
            }
            catch (Exception)
            {
                // Fallback used if the temp folder cannot be combined or created: a platform
                // subfolder next to the executing assembly. If creating that folder also fails,
                // the exception leaves this method.
                var codeBase = Assembly.GetExecutingAssembly().Location;
                var uri = new UriBuilder(codeBase);
                // UriBuilder parses the location, and UnescapeDataString turns escaped characters
                // such as %20 back into a plain file system path.
                var path = Uri.UnescapeDataString(uri.Path);
                var rootFolder = Path.GetDirectoryName(path);
                dstFolder = Path.Combine(rootFolder, platform);
                if (!Directory.Exists(dstFolder)) { Directory.CreateDirectory(dstFolder); }
            }
            // The file is named only by the bare name, for example "PdfSecureAPI.dll", which
            // matches the DllImport library name so the loader finds it in this folder.
            var dstFile = Path.Combine(dstFolder, string.Format("{0}.dll", name));

            try
            {
                // If no resource has this name, the stream is null, nothing is written and the
                // folder is still returned.
                using (Stream input = Assembly.GetExecutingAssembly().GetManifestResourceStream(dll))
                {
                    if (input != null)
                    {
                        // FileMode.Create overwrites any copy left by an earlier run.
                        using (Stream output = new FileStream(dstFile, FileMode.Create))
                        {
                            byte[] buffer;
                            // The resource is copied in 8096-byte chunks until Read returns 0;
                            // only bytesRead bytes of each chunk are written.
                            buffer = new byte[8096];
                            int bytesRead;
                            while ((bytesRead = input.Read(buffer, 0, buffer.Length)) > 0)
                            {
                                output.Write(buffer, 0, bytesRead);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Writing can fail, for example when a copy in this folder is already in use. An
                // existing file is then reused, and the error is only rethrown when no file exists
                // at all.
                if (!File.Exists(dstFile)) { throw e; }
            }
            // Returns the folder rather than the file path, so every name extracted on the same
            // platform yields the same folder.
            return dstFolder;
        }

        /// <summary>
        /// Setup (extract) unmanaged dlls
        /// </summary>
        internal static void SetupUnmanagedDll()
        {
            // Both DLLs go to the same folder, so the folder returned for PdfSecureAPI also covers
            // pdcjk.
            var dst = ExtractDll("PdfSecureAPI");
            ExtractDll("pdcjk");
            // This must happen before the first call into PdfSecureAPI.dll, because the DllImport
            // bindings load the library lazily on that first call and search this directory.
            if (dst != null) { SetDllDirectory(dst); }
        }

        #region External function calls

        /// <summary>
        /// Every binding below loads PdfSecureAPI.dll from the directory set in SetupUnmanagedDll.
        /// The W-suffixed functions receive UTF-16 strings, in line with CharSet.Unicode.
        /// </summary>
        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureInitialize();

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern IntPtr PdfSecureCreateObject();

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureDestroyObject(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSetLicenseKeyW(string licenseKey);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureGetLicenseIsValid();

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureTerminate();

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureClose(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern ErrorCode PdfSecureGetErrorCode(IntPtr handle);

        /// <summary>
        /// Returns a pointer to a native UTF-16 string; the ErrorMessage getter copies it into a
        /// managed string.
        /// </summary>
        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern IntPtr PdfSecureGetErrorMessageW(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern IntPtr PdfSecureGetPdf(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureBeginSessionW(IntPtr handle, string provider);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureEndSession(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSetSessionPropertyStringW(IntPtr handle, string name, string value);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSetSessionPropertyBytesW(IntPtr handle, string name, IntPtr ptr, UIntPtr length);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureTestSession(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureOpenW(IntPtr handle, string fileName, string password);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureOpenMemW(IntPtr handle, IntPtr ptr, UIntPtr length, string password);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureSetInfoEntryW(IntPtr handle, String key, String value);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern IntPtr PdfSecureGetInfoEntryW(IntPtr handle, String key);

        /// <summary>
        /// SaveAs calls this with only a file name. The remaining arguments are passed as null or
        /// -1.
        /// </summary>
        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSaveAsW(IntPtr handle, string fileName, string userPwd, string ownerPwd, int permissionFlags, int keyLength, string strF, string stmF);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSaveInMemoryW(IntPtr handle, string userPwd, string ownerPwd, int permissionFlags, int keyLength, string strF, string stmF);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureAddSignature(IntPtr handle, IntPtr signature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureAddDocMDPSignature(IntPtr handle, IntPtr signature, Int16 accessPermissions);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureAddSignatureField(IntPtr handle, IntPtr signature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSignSignatureField(IntPtr handle, IntPtr signature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureAddPreparedSignature(IntPtr handle, IntPtr signature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureAddTimeStampSignature(IntPtr handle, IntPtr signature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern Int32 PdfSecureGetSignatureCount(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern IntPtr PdfSecureGetSignature(IntPtr handle, Int32 index);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSignPreparedSignature(IntPtr handle, IntPtr signature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureValidateSignature(IntPtr handle, IntPtr signature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern Int16 PdfSecureGetRevisionCount(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern UIntPtr PdfSecureGetRevision(IntPtr handle, Int16 iRevision, IntPtr retBuffer, UIntPtr retBufferLength);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern IntPtr PdfSecureGetMetadata(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureSetMetadataW(IntPtr handle, string srcFileName);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureGetNoCache(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureSetNoCache(IntPtr handle, bool noCache);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureAddStampsW(IntPtr handle, string fileName);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureAddStampsMem(IntPtr handle, IntPtr ptr, UIntPtr length);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureGetForceEncryption(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureSetForceEncryption(IntPtr handle, bool forceEncryption);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureGetForceSignature(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureSetForceSignature(IntPtr handle, bool forceSignature);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern bool PdfSecureGetLinearize(IntPtr handle);

        [DllImport("PdfSecureAPI.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        static extern void PdfSecureSetLinearize(IntPtr handle, bool linearize);

        #endregion

        /// <summary>
        /// Create new PDF document
        /// </summary>
        public Document()
        {
            // Initialize must run first, so that the DLL is extracted and the library is
            // initialized before the native object is created.
            Initialize();
            handle = PdfSecureCreateObject();
        }

        /// <summary>
        /// Disposes the PDF document
        /// </summary>
        ~Document()
        {
            // Releases the native object when an instance is collected without Dispose having been
            // called.
            internalDispose();
        }

        public void Dispose()
        {
            // GC.SuppressFinalize is not called, so the finalizer still runs later. The zero check
            // in internalDispose makes that second call do nothing.
            internalDispose();
        }

        private void internalDispose()
        {
            // The zero check makes repeated disposal harmless and skips handles that were never
            // created.
            if (handle != IntPtr.Zero)
                PdfSecureDestroyObject(handle);
            // The handle is reset so that later disposal calls see zero and do not destroy the
            // same native object twice.
            handle = IntPtr.Zero;
        }

        /// <summary>
        /// Closes the PDF document
        /// </summary>
        /// <returns>True if operation was successful</returns>
        public bool Close()
        {
            // Close is separate from disposal: the native object stays alive after Close and still
            // has to be destroyed through Dispose.
            return PdfSecureClose(handle);
        }

        /// <summary>
        /// Gets the last error code
        /// </summary>
        public ErrorCode ErrorCode { get { return PdfSecureGetErrorCode(handle); } }

        /// <summary>
        /// Gets the last error message
        /// </summary>
        public String ErrorMessage
        {
            get
            {
                // A zero pointer gives null. Otherwise the native UTF-16 text is copied into a new
                // managed string on each read.
                var ptr = PdfSecureGetErrorMessageW(handle);
                if (ptr == IntPtr.Zero) { return null; }
                return Marshal.PtrToStringUni(ptr);
            }
        }

        /// <summary>
        /// Opens a token device (chipcard).
        /// </summary>
        /// <param name="slotID">ID of slot containing token</param>
        /// <param name="password">Password for slot</param>
        /// <returns>True if succeeded</returns>
        public bool OpenToken(int slotID = -1, String password = null)
        {
            // The environment variable overrides the library name; when it is unset, "cvP11.dll"
            // is used.
            string library = Environment.GetEnvironmentVariable("SUISSEID_LIB");
            if (library == null) { library = "cvP11.dll"; }

            String provider = null;
            // The provider string has the form library;slot;password, where -1 means no slot. For
            // example, slot 2 with password "x" gives "cvP11.dll;2;x", no slot with password "x"
            // gives "cvP11.dll;;x", slot 2 without a password gives "cvP11.dll;2", and neither
            // gives just "cvP11.dll". The four branches cover every combination, so provider is
            // always set.
            if ((slotID == -1) && (password == null)) { provider = library; }
            else if ((slotID == -1) && (password != null)) { provider = string.Format("{0};;{1}", library, password); }
            else if ((slotID != -1) && (password == null)) { provider = string.Format("{0};{1}", library, slotID); }
            else if ((slotID != -1) && (password != null)) { provider = string.Format("{0};{1};{2}", library, slotID, password); }
            return BeginSession(provider);
        }

        /// <summary>
        /// Connects to SIDSS using the provided SAML token
        /// </summary>
        /// <param name="url">SIDSS (PDFSignAsPDF) URL</param>
        /// <param name="saml">Binary SAML</param>
        /// <param name="sslClientCert">Path to client certificate</param>
        /// <param name="sslClientCertPwd">Password of the client certificate</param>
        /// <param name="sslServerCert">Path to SIDSS server certificate</param>
        /// <returns>True if succeeded</returns>
        public bool ConnectSIDSS(string url, byte[] saml, string sslClientCert, string sslClientCertPwd, string sslServerCert)
        {
            // Each property is set only when its argument is non-null, and all of them are set
            // before BeginSession. The first property that fails returns false without beginning
            // the session. The client certificate password is only set when a client certificate
            // path is given.
            if (saml != null) { if (!SetSessionPropertyBytes("SAMLToken", saml)) { return false; } }
            if (sslClientCert != null)
            {
                if (!SetSessionPropertyString("SSLClientCertificate", sslClientCert)) { return false; }
                if (sslClientCertPwd != null) { if (!SetSessionPropertyString("SSLClientCertificatePassword", sslClientCertPwd)) { return false; } }
            }
            if (sslServerCert != null) { if (!SetSessionPropertyString("SSLServerCertificate", sslServerCert)) { return false; } }
            return BeginSession(url);
        }

        /// <summary>
        /// Connects to SwissSign DSS using the provided identity.
        /// </summary>
        /// <param name="url">DSS URL</param>
        /// <param name="identity">Identity used at the DSS</param>
        /// <param name="sslClientCert">Path to client certificate</param>
        /// <param name="sslClientCertPwd">Password of the client certificate</param>
        /// <param name="sslServerCert">Path to DSS server certificate</param>
        /// <returns>True if succeeded</returns>
        internal bool ConnectDSS(string url, String identity, string sslClientCert, string sslClientCertPwd, string sslServerCert)
        {
            // Follows the same pattern as ConnectSIDSS, but sets an Identity string instead of a
            // SAML token.
            if (identity != null) { if (!SetSessionPropertyString("Identity", identity)) { return false; } }
            if (sslClientCert != null)
            {
                if (!SetSessionPropertyString("SSLClientCertificate", sslClientCert)) { return false; }
                if (sslClientCertPwd != null) { if (!SetSessionPropertyString("SSLClientCertificatePassword", sslClientCertPwd)) { return false; } }
            }
            if (sslServerCert != null) { if (!SetSessionPropertyString("SSLServerCertificate", sslServerCert)) { return false; } }
            // The profile is set on every call, as the last property before the session begins.
            if (!SetSessionPropertyString("DSSProfile", "http://dss.swisssign.net/dss/profile/pades/1.0")) { return false; }
            return BeginSession(url);
        }

        /// <summary>
        /// Begins a session, to access cryptographic devices or SAM (trustcenter).
        /// </summary>
        /// <param name="provider">Cryptographic device URL</param>
        /// <returns>True if succeeded</returns>
        internal bool BeginSession(string provider)
        {
            // Provider is either the library specification built by OpenToken or the service URL
            // passed by ConnectSIDSS or ConnectDSS.
            return PdfSecureBeginSessionW(handle, provider);
        }

        /// <summary>
        /// Sets string property of underlying cryptographic device.
        /// </summary>
        /// <param name="name">Name of property</param>
        /// <param name="value">Value of property</param>
        /// <returns>True if edit succeeded</returns>
        internal bool SetSessionPropertyString(string name, string value)
        {
            return PdfSecureSetSessionPropertyStringW(handle, name, value);
        }

        /// <summary>
        /// Sets binary property of underlying cryptographic device.
        /// </summary>
        /// <param name="name">Name of property</param>
        /// <param name="value">Value of property</param>
        /// <returns>True if edit succeeded</returns>
        internal bool SetSessionPropertyBytes(string name, byte[] value)
        {
            // The length comes from the array's long length cast to uint. A null array throws
            // here, so ConnectSIDSS checks for null before calling.
            var totalSize = new UIntPtr((uint)value.GetLongLength(0));
            // Pinning stops the garbage collector from moving the array while native code reads
            // from the address handed to it.
            var pinnedValue = GCHandle.Alloc(value, GCHandleType.Pinned);
            var ret = PdfSecureSetSessionPropertyBytesW(handle, name, pinnedValue.AddrOfPinnedObject(), totalSize);
            // The array is unpinned as soon as the native call returns, so it can move again.
            pinnedValue.Free();
            return ret;
        }

        /// <summary>
        /// Opens the specified file
        /// </summary>
        /// <param name="fileName">Local file name</param>
        /// <param name="password">Password to decrypt PDF</param>
        /// <returns>True if succeeded</returns>
        public bool Open(string fileName, string password)
        {
            // Opens the file into the native object held by this instance; the result of the
            // native call is returned unchanged.
            return PdfSecureOpenW(handle, fileName, password);
        }

        /// <summary>
        /// Save document in the specified file
        /// </summary>
        /// <param name="fileName">Local file name</param>
        /// <returns>True if succeeded</returns>
        public bool SaveAs(string fileName)
        {
            // Only the file name is supplied: both passwords and both filter names are null, and
            // permission flags and key length are -1.
            return PdfSecureSaveAsW(handle, fileName, null, null, -1, -1, null, null);
        }

        public bool AddSignature(Signature signature)
        {
            // Passes the signature object's own native handle, so signature must be non-null and
            // still hold a live handle.
            return PdfSecureAddSignature(handle, signature.handle);
        }

        #region Initialization

        /// <summary>
        /// Initializes the library once per process.
        /// </summary>
        internal static void Initialize()
        {
            // The flag is checked inside the lock, so only one thread can run the setup and others
            // wait until it has finished.
            lock (initLock)
            {
                if (!initialized)
                {
                    // Order matters: extraction and the search path change must come before
                    // PdfSecureInitialize, which is the first call that loads PdfSecureAPI.dll.
                    SetupUnmanagedDll(); // extract unmanaged dlls
                    PdfSecureInitialize();

                    // license
                    PdfSecureSetLicenseKeyW("YOUR-LICENSE-KEY");

                    // Registered only once per process because it sits inside the initialized
                    // guard, so PdfSecureTerminate runs a single time at process exit.
                    System.AppDomain.CurrentDomain.ProcessExit += new EventHandler((sender, e) =>
                    {
                        PdfSecureTerminate();
                    });
                    // Set last, so if any earlier step throws, the flag stays false and the next
                    // constructor retries the whole sequence.
                    initialized = true;
                }
            }
        }

        #endregion
    }
}
