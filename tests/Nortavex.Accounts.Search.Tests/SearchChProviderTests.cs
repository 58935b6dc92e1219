using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SearchChStandIn;
using Xunit;

namespace Nortavex.Accounts.Search.Tests
{
  /// <summary>
  /// Searches through the provider against the search.ch stand-in, started on a free port of
  /// 127.0.0.1 and found through SEARCHCH_API_URL.
  /// </summary>
  public class SearchChProviderTests : IDisposable
  {
    /// <summary>
    /// The server is started with this key, and the refusal test relies on a provider built with a
    /// different key being turned away.
    /// </summary>
    private const string ApiKey = "test-key";
    private readonly SearchChServer m_Server;

    public SearchChProviderTests()
    {
      int port = FreePort();
      m_Server = new SearchChServer(string.Format("http://127.0.0.1:{0}/api/", port), ApiKey);
      m_Server.Start();
      // Set after the server has started. The value differs from the server's prefix only by the
      // trailing question mark.
      Environment.SetEnvironmentVariable("SEARCHCH_API_URL", string.Format("http://127.0.0.1:{0}/api/?", port));
    }

    public void Dispose()
    {
      m_Server.Dispose();
    }

    private static int FreePort()
    {
      // Port 0 lets the system pick a free loopback port. The listener is stopped again at once so
      // that the server can bind that port.
      var l = new TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      return port;
    }

    private static AccountEntry Account(string lastName, string firstName, string phone, string street, string houseNumber, string postalCode, string city)
    {
      return new AccountEntry
      {
        LastName = lastName, FirstName = firstName, Phone = phone, Street = street,
        HouseNumber = houseNumber, PostalCode = postalCode, City = city
      };
    }

    /// <summary>
    /// Runs one search as the account search dialog does and waits for its completion or error
    /// event; a plain SynchronizationContext stands in for the UI thread's.
    /// </summary>
    private static AccountsSearchErrorEventArgs Search(SearchChProvider provider, AccountEntry account, out bool completed)
    {
      var previous = SynchronizationContext.Current;
      // A plain context posts callbacks to the thread pool, so events the provider raises through
      // it can still run while this thread blocks in Wait.
      SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
      try
      {
        var done = new ManualResetEventSlim();
        AccountsSearchErrorEventArgs error = null;
        bool ok = false;
        provider.OnSearchComplete += (s, e) => { ok = true; done.Set(); };
        provider.OnSearchError += (s, e) => { error = e; done.Set(); };

        provider.InitSearchSystem();
        provider.SetAccountSearchData(account);
        provider.PerformSearch();

        Assert.True(done.Wait(TimeSpan.FromSeconds(30)), "the search raised no event");
        completed = ok;
        return error;
      }
      finally
      {
        // Restored so that the replaced context does not leak into other tests that run on this
        // thread.
        SynchronizationContext.SetSynchronizationContext(previous);
      }
    }

    [Fact]
    public void Search_SendsWhatAndWhereAndReadsTheFoundEntries()
    {
      var provider = new SearchChProvider(ApiKey);
      bool completed;
      var error = Search(provider, Account(" Muster ", "Hans", "044 123 45 67", "Bahnhofstrasse", "12", "8001", "Zürich"), out completed);

      Assert.Null(error);
      Assert.True(completed);
      // Name and phone parts go into was and address parts into wo, each trimmed, with spaces
      // removed from the phone and words joined by plus signs. The umlaut is percent-encoded as
      // UTF-8, and the comparison ignores case so the case of the hex digits does not matter.
      Assert.Equal("was=Muster+Hans+0441234567&wo=Bahnhofstrasse+12+8001+Z%c3%bcrich&maxnum=10&key=test-key",
        m_Server.LastQuery, StringComparer.OrdinalIgnoreCase);

      var found = Assert.Single(provider.FoundAccounts);
      Assert.Equal("Muster", found.LastName);
      Assert.Equal("Hans", found.FirstName);
      Assert.Equal("Bahnhofstrasse", found.Street);
      Assert.Equal("12", found.HouseNumber);
      Assert.Equal("8001", found.PostalCode);
      Assert.Equal("Zürich", found.City);
      Assert.Equal("+41441234567", found.Phone);
      Assert.Equal("Fax", found.Phone1Type);
      Assert.Equal("+41441234568", found.Phone1);
      Assert.Equal("Mobile", found.Phone2Type);
      Assert.Equal("+41791234567", found.Phone2);
      Assert.Equal("hans.muster@example.ch", found.Email);
      Assert.Equal("http://www.example.ch", found.Homepage);
    }

    [Fact]
    public void Search_RefusedRequest_RaisesErrorEventInsteadOfCompletion()
    {
      var provider = new SearchChProvider("wrong-key");
      bool completed;
      var error = Search(provider, Account("Muster", "", "", "", "", "", ""), out completed);

      Assert.False(completed);
      Assert.NotNull(error);
      Assert.Equal("Search.ch.error", error.Code);
      Assert.StartsWith("Search.ch request failed with the following error:", error.Message);
      // A refused request leaves no found accounts behind.
      Assert.Empty(provider.FoundAccounts);
    }
  }
}
