/*
 * Searches the search.ch telephone directory over HTTP. SetAccountSearchData turns an entry into
 * URL-encoded query parameters: names and phone go into "was", address parts into "wo", and
 * results are capped at 10. MakeRequestString appends the non-empty parameters to the base URL.
 * SearchRequest sends a GET and loads the XML body only on HTTP 200. CheckSearchResult turns any
 * other status into an exception, and ProcessSearchResult wraps each "entry" element in a
 * SearchChEntry. InitSearchSystem must run before SetAccountSearchData, because it creates the
 * parameter dictionary that SetAccountSearchData writes to.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using System.Net;
using System.Web;
using System.Globalization;
using System.Diagnostics;
using System.Xml;
using System.Xml.Linq;

using System.Threading;
using System.Threading.Tasks;

namespace Nortavex.Accounts.Search
{
  public class SearchChProvider: AccountsSearchProvider
  {

    #region private members
    // The SEARCHCH_API_URL environment variable, when set, replaces the service address.
    private string m_SearchURL = Environment.GetEnvironmentVariable("SEARCHCH_API_URL") ?? "http://tel.search.ch/api/?";
    private string m_SearchAPIKey;
    private XDocument m_XmlResponse;
    #endregion

    #region supported request parameters
    /// <summary>
    /// Each member's name, lowercased, is the query parameter name, for example Count_only becomes
    /// "count_only".
    /// </summary>
    public enum RequestParams { Was, Wo, Q, Private, Firma, Pos, Maxnum, Key, Lang, Count_only };
    private Dictionary<RequestParams, string> m_RequestParams;
    #endregion




    #region public methods
    public SearchChProvider(string searchAPIKey)
    {
      m_Caption = "Search.ch";

      m_SearchAPIKey = searchAPIKey;
    }



    public override void InitSearchSystem()
    {
      // Repeat calls keep the existing dictionary and any parameters already written to it.
      if (m_Initialized) { return; }

      // Every entry except Key starts empty and is left out of the URL until set; Key holds the
      // constructor's API key unencoded.
      m_RequestParams = new Dictionary<RequestParams, string>()
      {
        { RequestParams.Was, string.Empty }, { RequestParams.Wo, string.Empty }, 
        { RequestParams.Q, string.Empty }, { RequestParams.Private, string.Empty }, { RequestParams.Firma, string.Empty },
        { RequestParams.Pos, string.Empty }, { RequestParams.Maxnum, string.Empty }, { RequestParams.Key, m_SearchAPIKey },
        { RequestParams.Lang, string.Empty }, { RequestParams.Count_only, string.Empty }
      };

      base.InitSearchSystem();
    }


    public override void SetAccountSearchData(AccountEntry account)
    {
      base.SetAccountSearchData(account);

      this.SetRequestParams(m_Account);
    }


    protected override long SearchRequest(CancellationToken ct)
    {
      // The URL is built from whatever parameters the last SetAccountSearchData wrote.
      HttpWebRequest request = (HttpWebRequest)WebRequest.Create(this.MakeRequestString());
      request.ContentType = "application/x-www-form-urlencoded";
      request.Method = "GET";

      m_XmlResponse = null;
      // GetResponse throws WebException for error statuses such as 403, so those reach
      // HandleExceptions as WebException; when it returns, this default is replaced by the real
      // status.
      long code = (long)HttpStatusCode.NotFound;
      using (HttpWebResponse r = (HttpWebResponse)request.GetResponse())
      {
        // Cancellation is checked only after the response arrives; the HTTP request itself is not
        // aborted.
        ct.ThrowIfCancellationRequested();

        HttpStatusCode statusCode = r.StatusCode;
        if (statusCode == HttpStatusCode.OK)
        {
          // A malformed body throws XmlException here, which HandleExceptions reports with the
          // day-limit message.
          m_XmlResponse = XDocument.Load(r.GetResponseStream());
        }//if
        code = (long)statusCode;
      }//using HttpWebResponse
      
      return code;
    }


    protected override void ProcessSearchResult(CancellationToken ct)
    {
      base.ProcessSearchResult(ct);
      // A null document means the last request did not return 200, so the cleared list stays
      // empty.
      if (m_XmlResponse == null) { return; }

      // Entries are matched at any depth, and only in the root element's namespace.
      var entries = m_XmlResponse.Root.Descendants(m_XmlResponse.Root.Name.Namespace + "entry");
      foreach (XElement entry in entries)
      {
        if (ct.IsCancellationRequested)
        {
          // The list and document are cleared before throwing so that a cancelled search leaves no
          // partial results; the throw ends the task Canceled.
          m_FoundAccounts.Clear();
          m_XmlResponse = null;
          ct.ThrowIfCancellationRequested();
        }

        m_FoundAccounts.Add(new SearchChEntry(entry));
      }//foreach
    }


    protected override void CheckSearchResult(long code)
    {
      if (code == 200) { return; }
      switch (code - 400)
      {
        case 0:
        case 1:
          throw new Exception("Invalid request");

        case 3:
          throw new Exception("Authorisation failed, wrong API key");

        case 4:
          throw new Exception("No API feed on this URL");

        default:
          break;
      }//switch

      throw new Exception(Enum.GetName(typeof(HttpStatusCode), code));
    }

    protected override void HandleExceptions(AggregateException ae)
    {
      if (ae == null) { return; }

      // The lambda returns true for every exception, so nothing is rethrown; a
      // TaskCanceledException is only traced and raises no error event.
      ae.Handle((ex) =>
      {
        if (ex is WebException)
        {
          string msg = string.Format("Search.ch request failed with the following error: {0}", ex.Message);
          tsSearch.TraceEvent(TraceEventType.Error, 1, msg);
          RaiseSearchErrorEvent("Search.ch.error", msg);					
        }
        else if (ex is XmlException)
        {
          string msg = string.Format("Search.ch request failed: problems with getting search results. Please, insure that you have not exceeded day limit (1000 found entries).");
          tsSearch.TraceEvent(TraceEventType.Error, 1, msg);
          RaiseSearchErrorEvent("SearchChXmlValidation", msg);
        }
        else if (ex is TaskCanceledException)
        {
          tsSearch.TraceEvent(TraceEventType.Information, 1, "Search request was cancelled");
        }
        else
        {
          string msg = string.Format("Search.ch request failed with the following error: {0}.", ex.Message);
          tsSearch.TraceEvent(TraceEventType.Error, 1, msg);
          RaiseSearchErrorEvent("Search.ch.error", msg);					
        }//if
        
        return true;
      });//Handle
    }//HandleExceptions

    #endregion


    #region private methods
    private void SetRequestParams(AccountEntry account)
    {
      // With LastName "X", FirstName "Y" and Phone "044 12 34", "was" becomes "X Y 0441234";
      // spaces are removed from the phone only.
      StringBuilder value = new StringBuilder();

      //last name
      if (!string.IsNullOrEmpty(account.LastName.Trim())) { value.Append(account.LastName.Trim()); }

      //first name
      if (!string.IsNullOrEmpty(account.FirstName.Trim()))
      {
        // When LastName is empty, the value starts with a space, so FirstName "Y" alone gives "
        // Y".
        value.Append(" ");
        value.Append(account.FirstName.Trim());
      }//if


      //phone
      if (!string.IsNullOrEmpty(account.Phone.Trim()))
      {
        value.Append(" ");
        value.Append(account.Phone.Trim().Replace(" ",""));
      }//if




      //
      //SEARCH WHAT - Was
      //
      this.SetRequestParameter(RequestParams.Was, value.ToString());


      // Clearing the builder lets it be reused for the "where" part.
      value.Length = 0;



      //street name
      if (!string.IsNullOrEmpty(account.Street.Trim())) { value.Append(account.Street.Trim()); }

      //house number
      if (!string.IsNullOrEmpty(account.HouseNumber.Trim()))
      {
        // Street "Main", HouseNumber "5", PostalCode "8000" and City "Zurich" give "Main 5 8000
        // Zurich".
        value.Append(" ");
        value.Append(account.HouseNumber.Trim());
      }//if

      //postal code
      if (!string.IsNullOrEmpty(account.PostalCode.Trim()))
      {
        value.Append(" ");
        value.Append(account.PostalCode.Trim());
      }//if

      //city
      if (!string.IsNullOrEmpty(account.City.Trim()))
      {
        value.Append(" ");
        value.Append(account.City.Trim());
      }//if

      //
      //SEARCH WHERE - Wo
      //
      this.SetRequestParameter(RequestParams.Wo, value.ToString());

      // Every search asks for at most 10 results.
      this.SetRequestParameter(RequestParams.Maxnum, "10");
    }

    private void SetRequestParameter(RequestParams key, string value)
    {
      // UrlEncode turns spaces into '+', so " Y" is stored as "+Y".
      m_RequestParams[key] = HttpUtility.UrlEncode(value);
    }

    private string MakeRequestString()
    {
      StringBuilder request = new StringBuilder();
      request.Append(m_SearchURL);

      foreach (KeyValuePair<RequestParams, string> item in m_RequestParams)
      {
        // Empty values are skipped, so unset parameters never appear in the URL.
        if (item.Value.Equals(string.Empty)) { continue; }

        //add & separator
        if (!item.Key.Equals(RequestParams.Was)) { request.Append('&'); }

        request.Append(item.Key.ToString().ToLower(CultureInfo.InvariantCulture));
        request.Append('=');
        request.Append(item.Value);
      }//foreach

      return request.ToString();
    }//MakeRequestString
    #endregion

  }
}
