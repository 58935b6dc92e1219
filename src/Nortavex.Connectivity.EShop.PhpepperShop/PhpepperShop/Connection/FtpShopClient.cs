/*
 * Performs file operations on the shop's FTP server. Connect stores the base URL and the
 * credentials, and every other call builds a fresh FtpWebRequest for a path relative to that base
 * through CreateFtpWebRequest, so Connect must run first. An ftpes URL switches SSL on and is
 * rewritten to ftp; the encryption is then carried by EnableSsl on each request. Server errors
 * surface as WebException, except in CheckFileExists, which turns them into a result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Connection
{
   public class FtpShopClient: IShopFileClient
   {
      protected string ftpBaseUrl;
      protected string ftpUser;
      protected SecureString ftpPassword;
      protected bool useSsl;

      public virtual void Connect(string url, string user, SecureString securePassword)
      {
         if (string.IsNullOrEmpty(user))
            throw new ArgumentException("PhpPepperShop connector ftp login is empty");

         if (string.IsNullOrEmpty(url))
            throw new ArgumentException("PhpPepperShop connector ftp url is empty");

         // Any failure here, including a malformed url rejected by the Uri constructor, is
         // rethrown as one ArgumentException that names the url.
         try
         {
            var uri = new Uri(url);
            if (string.IsNullOrEmpty(uri.Scheme) || !uri.Scheme.StartsWith("ftp", StringComparison.InvariantCultureIgnoreCase))
               throw new ArgumentException();
         }
         catch
         {
            throw new ArgumentException("Invalid ftp url: [" + url + "]");
         }

         Uri uriFtp = new Uri(url);
         if (uriFtp.Scheme.StartsWith("ftpes", StringComparison.InvariantCultureIgnoreCase))
         {
            useSsl = true;
            url = url.Replace("ftpes", "ftp");
         }

         ftpUser = user;
         ftpPassword = securePassword;
         ftpBaseUrl = url;
         if (!ftpBaseUrl.EndsWith("/"))
            ftpBaseUrl += "/";
      }

      /// <summary>
      /// Probes the file by asking for its modification timestamp. Only a 550 file-unavailable
      /// reply gives false; success or any other error reply gives true.
      /// </summary>
      public virtual bool CheckFileExists(string path)
      {
         FtpWebRequest request = CreateFtpWebRequest(path, WebRequestMethods.Ftp.GetDateTimestamp);
         bool exists = true;

         FtpWebResponse response = null;
         try
         {
            response = (FtpWebResponse)request.GetResponse();
         }
         catch (WebException ex)
         {
            response?.Dispose();
            response = (FtpWebResponse)ex.Response;

            // ex.Response is null for errors without a server reply, such as a timeout, so such
            // errors leave the result true.
            if (response?.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
               exists = false;
         }
         finally
         {
            response?.Dispose();
         }
         return exists;
      }

      public virtual void DeleteFile(string path)
      {
         var request = CreateFtpWebRequest(path, WebRequestMethods.Ftp.DeleteFile);

         // The delete runs when the response is fetched, and disposing the response releases it at
         // once.
         using (request.GetResponse())
         {
            
         }
      }

      /// <summary>
      /// Copies the whole remote file into the caller's stream at that stream's current position;
      /// the caller keeps ownership of the stream.
      /// </summary>
      public virtual void DownloadFile(string path, Stream stream)
      {
         var request = CreateFtpWebRequest(path, WebRequestMethods.Ftp.DownloadFile);
         using (var ftpResponse = (FtpWebResponse)request.GetResponse())
         using (var responseStream = ftpResponse.GetResponseStream())
         {
            responseStream.CopyTo(stream);
         }
      }

      /// <summary>
      /// Reads the detailed listing line by line and skips blank lines. Lines that fail to parse
      /// still become items, with a null Name.
      /// </summary>
      public virtual IEnumerable<FtpDirectoryItem>  ListDirectory(string path)
      {
         var request = CreateFtpWebRequest(path, WebRequestMethods.Ftp.ListDirectoryDetails);

         var items = new List<FtpDirectoryItem>();
         using (var ftpResponse = (FtpWebResponse)request.GetResponse())
         using (var responseStream = ftpResponse.GetResponseStream())
         {
            var reader = new StreamReader(responseStream);
            while (!reader.EndOfStream)
            {
               string line = reader.ReadLine();
               if (string.IsNullOrWhiteSpace(line))
                  continue;

               items.Add(new FtpDirectoryItem(line));
            }

         }
         return items;
      }

      /// <summary>
      /// ContentLength is set before the body is written, and the response is fetched afterwards so
      /// that the upload completes and server errors are raised.
      /// </summary>
      public virtual void UploadFile(string path, byte[] data)
      {
         var request = CreateFtpWebRequest(path, WebRequestMethods.Ftp.UploadFile);
         request.ContentLength = data.Length;

         using (var stream = request.GetRequestStream())
         {
            stream.Write(data, 0, data.Length);
         }

         using (request.GetResponse())
         {            
         }
      }

      protected virtual FtpWebRequest CreateFtpWebRequest(string path, string ftpWebRequestMethod)
      {
         var request = (FtpWebRequest)WebRequest.Create(ftpBaseUrl + path);
         request.EnableSsl = useSsl;
         request.Credentials = new NetworkCredential(ftpUser, ftpPassword);
         request.Method = ftpWebRequestMethod;

         return request;
      }

      public virtual void Dispose()
      {
         
      }
   }
}
