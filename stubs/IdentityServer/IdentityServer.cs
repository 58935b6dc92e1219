// Stand-in for the Microsoft identity platform (no such server can be had here): a small HTTPS
// server on 127.0.0.1 that signs users in with their password, renews the tokens it issued through
// their refresh tokens (each refresh token works once) and answers the OpenID Connect userinfo call
// for the access tokens it issued. A mail connector's authority URL setting points at it, e.g.
// https://127.0.0.1:PORT/tfp/TENANT/POLICY/ (a path of that form keeps MSAL from asking the public
// cloud's instance discovery). It serves HTTPS only, as MSAL requires, with the self-signed
// certificate for 127.0.0.1 kept beside this file; a client must be told to trust it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Web;

namespace StandIn.IdentityServer
{
    public sealed class IdentityServer : IDisposable
    {
        private static readonly string[] ReservedScopes = { "openid", "profile", "offline_access" };

        private readonly TcpListener listener;
        private readonly Dictionary<string, string> passwords = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, Grant> refreshTokens = new Dictionary<string, Grant>();
        private readonly Dictionary<string, Grant> accessTokens = new Dictionary<string, Grant>();
        private readonly object sync = new object();
        private Thread acceptThread;
        private volatile bool stopped;

        public IdentityServer(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            using (var stream = typeof(IdentityServer).Assembly.GetManifestResourceStream("standin-127.0.0.1.pfx"))
            using (var buffer = new MemoryStream())
            {
                stream.CopyTo(buffer);
                Certificate = new X509Certificate2(buffer.ToArray(), "standin", X509KeyStorageFlags.Exportable);
            }
        }

        /// <summary>The server's certificate, for the client's trust decision.</summary>
        public X509Certificate2 Certificate { get; }

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

        public string BaseUrl => $"https://127.0.0.1:{Port}/";

        public void AddUser(string userName, string password)
        {
            lock (sync)
            {
                passwords[userName] = password;
            }
        }

        public void Start()
        {
            listener.Start();
            acceptThread = new Thread(AcceptLoop) { IsBackground = true, Name = "IdentityServer" };
            acceptThread.Start();
        }

        public void Dispose()
        {
            stopped = true;
            listener.Stop();
        }

        private void AcceptLoop()
        {
            while (!stopped)
            {
                TcpClient client;
                try
                {
                    client = listener.AcceptTcpClient();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Serve(client));
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    using (var ssl = new SslStream(client.GetStream(), false))
                    {
                        ssl.ReadTimeout = 10000;
                        ssl.AuthenticateAsServer(Certificate, false, SslProtocols.Tls12, false);
                        var request = Request.Read(ssl);
                        if (request == null)
                        {
                            return;
                        }
                        Response response = Handle(request);
                        response.Write(ssl);
                    }
                }
                catch (Exception e)
                {
                    Console.Error.WriteLine("IdentityServer: " + e.Message);
                }
            }
        }

        private Response Handle(Request request)
        {
            if (request.Method == "POST" && request.Path.EndsWith("/token", StringComparison.OrdinalIgnoreCase))
            {
                return Token(HttpUtility.ParseQueryString(request.Body), request.Path.Substring(0, request.Path.Length - "/token".Length));
            }
            if (request.Method == "GET" && request.Path.EndsWith("/userinfo", StringComparison.OrdinalIgnoreCase))
            {
                return UserInfo(request.Headers.TryGetValue("authorization", out var value) ? value : null);
            }
            // Every other path answers 404. This includes the OpenID Connect discovery document
            // and signing keys that the Microsoft identity platform publishes.
            return Response.Json(404, "{\"error\":\"not_found\"}");
        }

        private Response Token(System.Collections.Specialized.NameValueCollection form, string issuerPath)
        {
            string clientId = form["client_id"];
            // Only a non-empty client_id is required. No app registration, client secret or
            // redirect URI is checked, unlike on the Microsoft identity platform, which rejects
            // clients it does not know.
            if (string.IsNullOrEmpty(clientId))
            {
                return Error("invalid_client", "client_id is missing");
            }
            string[] scopes = (form["scope"] ?? string.Empty).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            Grant grant;
            lock (sync)
            {
                // Only the password and refresh_token grants are served. The Microsoft identity
                // platform also serves the authorization code, client credentials and device code
                // flows, which get unsupported_grant_type here.
                switch (form["grant_type"])
                {
                    case "password":
                        string userName = form["username"] ?? string.Empty;
                        if (!passwords.TryGetValue(userName, out var password) || password != form["password"])
                        {
                            return Error("invalid_grant", "The user name or password is incorrect.");
                        }
                        grant = new Grant(userName, clientId, scopes);
                        break;
                    case "refresh_token":
                        string refreshToken = form["refresh_token"] ?? string.Empty;
                        if (!refreshTokens.TryGetValue(refreshToken, out var previous) || previous.ClientId != clientId)
                        {
                            return Error("invalid_grant", "The refresh token has expired or was revoked.");
                        }
                        // A refresh token is given up for the new one it buys.
                        refreshTokens.Remove(refreshToken);
                        grant = new Grant(previous.UserName, clientId, scopes);
                        break;
                    default:
                        return Error("unsupported_grant_type", "Only the password and refresh_token grants are served.");
                }
            }
            return Issue(grant, issuerPath);
        }

        private Response Issue(Grant grant, string issuerPath)
        {
            long now = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            const int lifetime = 3600;
            string uid = StableId(grant.UserName);
            string utid = StableId(issuerPath);
            string issuer = BaseUrl.TrimEnd('/') + issuerPath + "/v2.0/";
            // Every requested scope is granted as asked, minus the three reserved ones, with no
            // consent check. The Microsoft identity platform grants only permissions that have
            // been consented to.
            string grantedScopes = string.Join(" ", grant.Scopes.Where(s => !ReservedScopes.Contains(s)));

            string accessToken = UnsignedJwt(
                Pair("iss", issuer), Pair("aud", grant.ClientId), Pair("appid", grant.ClientId), Pair("oid", uid), Pair("tid", utid),
                Pair("upn", grant.UserName), Pair("scp", grantedScopes), Pair("jti", NewSecret()),
                Number("iat", now), Number("nbf", now), Number("exp", now + lifetime));
            string idToken = UnsignedJwt(
                Pair("iss", issuer), Pair("aud", grant.ClientId), Pair("sub", uid), Pair("oid", uid), Pair("tid", utid),
                Pair("preferred_username", grant.UserName), Pair("name", grant.UserName),
                Number("iat", now), Number("nbf", now), Number("exp", now + lifetime));
            string refreshToken = NewSecret();
            lock (sync)
            {
                refreshTokens[refreshToken] = grant;
                accessTokens[accessToken] = grant;
            }
            string clientInfo = Base64Url(Encoding.UTF8.GetBytes("{" + Pair("uid", uid) + "," + Pair("utid", utid) + "}"));

            return Response.Json(200, "{" + string.Join(",",
                Pair("token_type", "Bearer"), Pair("scope", grantedScopes), Number("expires_in", lifetime), Number("ext_expires_in", lifetime),
                Pair("access_token", accessToken), Pair("refresh_token", refreshToken), Pair("id_token", idToken),
                Pair("client_info", clientInfo)) + "}");
        }

        private Response UserInfo(string authorization)
        {
            const string bearer = "Bearer ";
            Grant grant = null;
            if (authorization != null && authorization.StartsWith(bearer, StringComparison.OrdinalIgnoreCase))
            {
                lock (sync)
                {
                    accessTokens.TryGetValue(authorization.Substring(bearer.Length).Trim(), out grant);
                }
            }
            if (grant == null)
            {
                return Response.Json(401, "{\"error\":\"invalid_token\"}");
            }
            return Response.Json(200, "{" + Pair("sub", StableId(grant.UserName)) + "," + Pair("preferred_username", grant.UserName) + "}");
        }

        private static Response Error(string error, string description)
        {
            return Response.Json(400, "{" + Pair("error", error) + "," + Pair("error_description", description) + "}");
        }

        /// <summary>
        /// Tokens carry alg none and an empty signature part, so a client that validates signatures
        /// rejects them. The Microsoft identity platform signs its tokens and publishes the keys to
        /// check them.
        /// </summary>
        private static string UnsignedJwt(params string[] claims)
        {
            return Base64Url(Encoding.UTF8.GetBytes("{\"alg\":\"none\",\"typ\":\"JWT\"}")) + "."
                + Base64Url(Encoding.UTF8.GetBytes("{" + string.Join(",", claims) + "}")) + ".";
        }

        private static string StableId(string text)
        {
            using (var md5 = MD5.Create())
            {
                return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text.ToLowerInvariant()))).ToString();
            }
        }

        private static string NewSecret()
        {
            var bytes = new byte[32];
            using (var random = RandomNumberGenerator.Create())
            {
                random.GetBytes(bytes);
            }
            return Base64Url(bytes);
        }

        private static string Base64Url(byte[] bytes)
        {
            return Convert.ToBase64String(bytes).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        private static string Pair(string name, string value)
        {
            return "\"" + name + "\":\"" + HttpUtility.JavaScriptStringEncode(value) + "\"";
        }

        private static string Number(string name, long value)
        {
            return "\"" + name + "\":" + value;
        }

        private sealed class Grant
        {
            public Grant(string userName, string clientId, string[] scopes)
            {
                UserName = userName;
                ClientId = clientId;
                Scopes = scopes;
            }

            public string UserName { get; }
            public string ClientId { get; }
            public string[] Scopes { get; }
        }

        private sealed class Request
        {
            public string Method;
            public string Path;
            public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public string Body = string.Empty;

            public static Request Read(Stream stream)
            {
                var head = new StringBuilder();
                while (!head.ToString().EndsWith("\r\n\r\n"))
                {
                    int b = stream.ReadByte();
                    if (b < 0)
                    {
                        return null;
                    }
                    head.Append((char)b);
                }
                string[] lines = head.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                string[] first = lines[0].Split(' ');
                var request = new Request { Method = first[0], Path = first[1].Split('?')[0] };
                foreach (string line in lines.Skip(1))
                {
                    int colon = line.IndexOf(':');
                    if (colon > 0)
                    {
                        request.Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
                    }
                }
                if (request.Headers.TryGetValue("content-length", out var lengthText) && int.TryParse(lengthText, out var length) && length > 0)
                {
                    var body = new byte[length];
                    int read = 0;
                    while (read < length)
                    {
                        int n = stream.Read(body, read, length - read);
                        if (n <= 0)
                        {
                            break;
                        }
                        read += n;
                    }
                    request.Body = Encoding.UTF8.GetString(body, 0, read);
                }
                return request;
            }
        }

        private sealed class Response
        {
            private int status;
            private string body;

            public static Response Json(int status, string body)
            {
                return new Response { status = status, body = body };
            }

            public void Write(Stream stream)
            {
                byte[] content = Encoding.UTF8.GetBytes(body);
                string reason = status == 200 ? "OK" : status == 400 ? "Bad Request" : status == 401 ? "Unauthorized" : "Not Found";
                // Each connection carries one request and is closed after the answer, since Serve
                // reads only one request and the header says Connection: close.
                string head = $"HTTP/1.1 {status} {reason}\r\nContent-Type: application/json; charset=utf-8\r\nContent-Length: {content.Length}\r\nCache-Control: no-store\r\nConnection: close\r\n"
                    + (status == 401 ? "WWW-Authenticate: Bearer error=\"invalid_token\"\r\n" : string.Empty) + "\r\n";
                byte[] headBytes = Encoding.ASCII.GetBytes(head);
                stream.Write(headBytes, 0, headBytes.Length);
                stream.Write(content, 0, content.Length);
                stream.Flush();
            }
        }
    }
}
