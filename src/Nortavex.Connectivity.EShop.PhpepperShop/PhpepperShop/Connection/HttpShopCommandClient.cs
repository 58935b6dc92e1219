/*
 * Triggers commands on the shop server by sending authenticated HTTP GET requests to URLs relative
 * to a base set in Connect. Each request carries a Basic Authorization header built by hand from
 * the stored user and SecureString password. The response is then checked for a 200 status and for
 * redirection. Connect must run before ExecuteShopCommand.
 */
using System;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Connection
{
   public class HttpShopCommandClient : IShopCommandClient
   {
      protected string httpBaseUrl;
      protected string httpUser;
      protected SecureString httpPassword;

      public virtual void Connect(string url, string user, SecureString securePassword)
      {
         if (string.IsNullOrEmpty(user))
            throw new ArgumentException("PhpPepperShop connector http login is empty");

         if (string.IsNullOrEmpty(url))
            throw new ArgumentException("PhpPepperShop connector http url is empty");

         try
         {
            var uri = new Uri(url);
            // The prefix check accepts both http and https.
            if (string.IsNullOrEmpty(uri.Scheme) || !uri.Scheme.StartsWith("http", StringComparison.InvariantCultureIgnoreCase))
               throw new ArgumentException();
         }
         catch
         {
            throw new ArgumentException("Invalid http url: [" + url + "]");
         }

         httpUser = user;
         httpPassword = securePassword;
         httpBaseUrl = url;
         if (!httpBaseUrl.EndsWith("/"))
            httpBaseUrl += "/";
      }

      /// <summary>
      /// The response body is never read; only its status and its final address matter.
      /// </summary>
      public virtual void ExecuteShopCommand(string url)
      {
         HttpWebRequest request = (HttpWebRequest)WebRequest.Create(httpBaseUrl + url);
         AddHttpAuthorizationHeader(request, httpUser, httpPassword);
         request.Method = WebRequestMethods.Http.Get;

         using (var response = (HttpWebResponse)request.GetResponse())
         {
            AssertHttpWebResponse(response, request);
            response.Close();
         }
      }

      /// <summary>
      /// Builds the Basic credential from the ISO-8859-1 bytes of "user:" followed by the
      /// single-byte ANSI bytes of the password. Example: user a and password b give the bytes of
      /// a:b and the header "Basic YTpi".
      /// </summary>
      void AddHttpAuthorizationHeader(HttpWebRequest request, string username, SecureString password)
      {
         string auth = Convert.ToBase64String(Encoding.GetEncoding("ISO-8859-1").GetBytes(username + ":").Concat(SecureStringToByteArray(password)).ToArray());
         request.Headers.Add(HttpRequestHeader.Authorization, "Basic " + auth);
      }

      /// <summary>
      /// Treats any status other than 200, such as 204, as an error. A redirect, which the request
      /// follows on its own, shows up as Address differing from RequestUri.
      /// </summary>
      void AssertHttpWebResponse(HttpWebResponse response, HttpWebRequest request)
      {
         if (response.StatusCode != HttpStatusCode.OK)
         {
            throw new WebException(string.Format("The remote server returned an error: ({0}) {1}",
                                                 response.StatusCode, Enum.GetName(typeof(HttpStatusCode), response.StatusCode)));
         }

         // This can be because of lack of valid passwords.
         if (request.Address != request.RequestUri)
         {
            throw new WebException(string.Format("The remote server redirected the request to: [{0}]. " +
                                                 "This was most likely due to a lack of valid authentication credentials in the request.",
                                                 request.RequestUri));
         }
      }

      /// <summary>
      /// Copies the password into an unmanaged ANSI buffer and reads one byte per character. The
      /// buffer is zeroed and freed even if reading fails.
      /// </summary>
      byte[] SecureStringToByteArray(SecureString secureString)
      {
         IntPtr ptr = Marshal.SecureStringToGlobalAllocAnsi(secureString);
         try
         {
            byte[] password = new byte[secureString.Length];
            for (int i = 0; i < password.Length; i++)
            {
               password[i] = Marshal.ReadByte(ptr, i);
            }

            return password;
         }
         finally
         {
            Marshal.ZeroFreeGlobalAllocAnsi(ptr);
         }
      }

      public virtual void Dispose()
      {
         
      }
   }
}
