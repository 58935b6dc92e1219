/*
 * Wraps a file client and a command client for exchanging data with a shop's admin area. File
 * operations build a remote path by plain string concatenation, from either the fixed
 * data-exchange directory or a caller-supplied prefix, then call the file client. Failures are
 * traced through the shared TraceSource and rethrown unchanged. Command requests are assembled as
 * relative URLs under shop/Admin/ and passed to the command client.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using Nortavex.Connectivity.EShop.PhpepperShop.Connection;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    public class EShopConnectorHelper : IDisposable
    {
        private static readonly TraceSource trace = new TraceSource("Connectivity.EShop");
        private const string HttpCommandUrl = "shop/Admin/caller/caller_aufruf.php?do=";
        private const string HttpImagesExecUrl = "shop/Admin/shop_image_clean.php";

        private const string FtpDataExchangePath = "shop/Admin/caller/cli_datenaustausch/";

        private readonly IShopFileClient client;
        private readonly IShopCommandClient commandClient;

        public EShopConnectorHelper(IShopFileClient client, IShopCommandClient commandClient)
        {
            this.client = client;
            this.commandClient = commandClient;
        }


		[Obsolete("In the next version, a dedicated method will be added to upload files to shop data exchange directory")]
        public void UploadToFtp(EShopRequestType type, string remoteFileName, string data, string localFileName = "")
        {
			UploadFileInternal(FtpDataExchangePath  + remoteFileName, data, localFileName);
		}

		/// <summary>
		/// No separator is inserted between prefix and name, so ftpExportUrl must end with one,
		/// e.g. "export/" + "a.csv" gives "export/a.csv".
		/// </summary>
		public void UploadToFtp(string ftpExportUrl, string remoteFileName, string data, string localFileName)
		{
			UploadFileInternal(ftpExportUrl + remoteFileName, data, localFileName);
		}

        private void UploadFileInternal(string path, string data, string localFileName)
        {
	        byte[] bytes;

            // A non-empty localFileName takes precedence and data is then ignored; otherwise data
            // is sent as UTF-8, with null becoming a zero-byte upload.
            if (!string.IsNullOrEmpty(localFileName))
                bytes = File.ReadAllBytes(localFileName);
            else
                bytes = Encoding.UTF8.GetBytes(data ?? string.Empty);

            try
            {
				client.UploadFile(path, bytes);
			}
			catch (Exception e)
            {
                trace.Error(e, $"Failed to upload {path}");
                throw;
            }
        }


        public bool CheckFileExistsFtp(string fileName)
        {
            return client.CheckFileExists(FtpDataExchangePath + fileName);
        }

        /// <summary>
        /// The delete runs only if the download returns without throwing, so a failed transfer
        /// leaves the remote file in place.
        /// </summary>
        public void DownloadAndDeleteFromFtp(string ftpFileName, string tmpFilePath)
        {
            DownloadFromFtp(ftpFileName, tmpFilePath);
            DeleteFromFtp(ftpFileName);
        }

		public void DownloadFromFtp(string ftpFileName, string tmpFilePath)
		{
			// File.Create creates or truncates the local file before the transfer; if the download
			// throws, the partly written file remains.
			using (Stream target = File.Create(tmpFilePath))
				DownloadFromFtp(ftpFileName, target);
		}

		public void DownloadFromFtp(string ftpFileName, Stream stream)
		{
			var path = FtpDataExchangePath + ftpFileName;

			try
			{
				client.DownloadFile(path, stream);
			}
			catch (Exception e)
			{
				trace.Error(e, $"Failed to download {ftpFileName}");
				throw;
			}
		}

        public void DeleteFromFtp(string ftpFileName)
        {
            DeleteFileInternal(FtpDataExchangePath + ftpFileName);
        }

		public void DeleteFromFtp(string ftpExportUrl, string ftpFileName)
		{
			DeleteFileInternal(ftpExportUrl + ftpFileName);
        }


        private void DeleteFileInternal(string path)
        {
            try
            {
                client.DeleteFile(path);
			}
			catch (Exception e)
			{
                trace.Error(e, $"Failed to delete {path}");
				throw;
			}
		}

        public void DeleteErrorFileFromFtp(string ftpFileName, bool throwOnError)
        {
            if (CheckFileExistsFtp(ftpFileName))
            {
                trace.Warning($"There is an error file on the server: {ftpFileName}. Downloading....");

                string content = null;
                using (var ms = new MemoryStream())
                {
                    DownloadFromFtp(ftpFileName, ms);
                    ms.Position = 0;
                    // The stream is rewound so reading starts at the first downloaded byte;
                    // StreamReader decodes as UTF-8 unless a byte-order mark says otherwise.
                    content = new StreamReader(ms).ReadToEnd();
                }
                // The remote file is deleted in both modes and before any exception is thrown, so
                // a later existence check no longer finds it.
                DeleteFromFtp(ftpFileName);

                // Long content is cut for the message: 400 characters become the first 250 plus
                // "....", 254 in total; 250 or fewer are kept as is.
                if (content.Length > 250)
                    content = content.Substring(0, 250) + "....";
                

                // With throwOnError the content goes into a LocalizableException whose
                // placeholders are filled by name; otherwise it is only traced as a warning and
                // the call returns normally.
                if (throwOnError)
                {
                    var ex = new LocalizableException("EShopExportErrorFile",
                        "Shop failed to process import. Error file: [{errorfilename}], [{errorfilecontent}]");
                    ex.LocalizableMessage.SetString("errorfilename", ftpFileName);
                    ex.LocalizableMessage.SetString("errorfilecontent", content);
                    throw ex;
                }
                else
                {
                    trace.Warning("Error file: " + content);
                }
            }
            
        }

        [Obsolete("Method is not used")]
        public IEnumerable<FtpDirectoryItem> ListFtpDirectory(EShopRequestType type)
        {
            throw new NotImplementedException("ListFtpDirectory is supported only in data file directory");
        }

		public IEnumerable<FtpDirectoryItem> ListFtpDirectory(string ftpExportUrl)
		{
			try
			{
				return client.ListDirectory(ftpExportUrl);
			}
			catch (Exception e)
			{
				trace.Error(e, $"Failed to list {ftpExportUrl}");
				throw;
			}
		}

		public void ExecuteHttpRequest(EShopRequestType type, string requestType = "", string addtionalParam = "")
        {
            StringBuilder url = new StringBuilder();

            // Example: requestType "export" with no extra parameter yields
            // shop/Admin/caller/caller_aufruf.php?do=export& (the ampersand is always appended);
            // any other type ignores both strings and sends the fixed HttpImagesExecUrl path.
            if (type == EShopRequestType.Data)
            {
                url.Append(HttpCommandUrl);
                url.Append(requestType);
                url.Append("&");
                url.Append(addtionalParam);
            }
            else
            {
                url.Append(HttpImagesExecUrl);
            }

            string data = url.ToString();
            commandClient.ExecuteShopCommand(data);
        }

		public void ExecuteShopCommandHttpRequest(string command)
		{
			// The command is appended verbatim, so it must carry any query string itself.
			commandClient.ExecuteShopCommand("shop/Admin/" + command);
		}


		[Obsolete("In the next version, a dedicated method will be added to upload files to shop data exchange directory")]
		public enum EShopRequestType
        {
            Data,
            ImageFiles
        }

        public virtual void Dispose()
        {
            // commandClient is not disposed here.
            client?.Dispose();
        }
    }
}
