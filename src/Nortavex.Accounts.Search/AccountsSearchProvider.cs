/*
 * Runs an account search in the background and reports the outcome through events. The caller sets
 * criteria with SetAccountSearchData and calls PerformSearch. A worker task calls SearchRequest,
 * then CheckSearchResult, then ProcessSearchResult. Continuations on the caller's synchronization
 * context then either pass a fault to HandleExceptions or raise OnSearchComplete. Subclasses
 * override these hooks; the base versions do nothing except clear the result list. FoundAccounts
 * exposes the same list that ProcessSearchResult refills on the worker thread.
 */
using System;
using System.Collections.Generic;
using System.Security.Permissions;

using System.Diagnostics;

using System.Threading;
using System.Threading.Tasks;


namespace Nortavex.Accounts.Search
{
  public abstract class AccountsSearchProvider
  {

    #region protected members
    protected AccountEntry m_Account;
    protected List<AccountEntry> m_FoundAccounts;

    protected CancellationTokenSource m_cts;

    protected string m_Caption;

    protected bool m_Initialized = false;
    #endregion

    #region public properties
    public List<AccountEntry> FoundAccounts { get { return m_FoundAccounts; } }
    public string Caption { get { return m_Caption; } }
    #endregion


    #region public events
    public event EventHandler<EventArgs> OnSearchComplete;
    public event EventHandler<AccountsSearchErrorEventArgs> OnSearchError;
    #endregion


    #region public methods
    public AccountsSearchProvider()
    {
      m_FoundAccounts = new List<AccountEntry>();
    }

    public virtual void InitSearchSystem()
    {
      m_Initialized = true;
    }

    public virtual void SetAccountSearchData(AccountEntry account)
    {
      m_Account = account;
    }


    public virtual void Dispose()
    {
    }


    protected virtual long SearchRequest(CancellationToken ct)
    {
      return 0;
    }

    protected virtual void ProcessSearchResult(CancellationToken ct)
    {
      m_FoundAccounts.Clear();
    }


    protected virtual void CheckSearchResult(long code)
    {
    }

    public virtual string CorrectPhone(string phone)
    {
          return phone;
    }


    protected virtual void HandleExceptions(AggregateException ae)
    {
    }






    public void PerformSearch()
    {
      // Every call replaces the previous source, so CancelSearch acts only on the most recent
      // search.
      m_cts = new CancellationTokenSource();

      // Perform the search query and pass the token to the body of code that should honor cancellation
      var t = Task.Factory.StartNew(() =>
        {
          long code = SearchRequest(m_cts.Token);
          // A cancellation seen here throws OperationCanceledException for the task's own token,
          // so the task ends Canceled, not Faulted; checking and processing are skipped and
          // neither continuation runs.
          m_cts.Token.ThrowIfCancellationRequested();

          // Overrides signal a bad status by throwing, which faults the task and routes the
          // exception to HandleExceptions.
          CheckSearchResult(code);
          ProcessSearchResult(m_cts.Token);
        }, m_cts.Token);

      // FromCurrentSynchronizationContext throws InvalidOperationException when the calling thread
      // has no synchronization context, so PerformSearch must be called from such a thread; both
      // events then fire on it.
      var sch = TaskScheduler.FromCurrentSynchronizationContext();
      t.ContinueWith(task =>
      {
        if (task.Exception == null) { return; }
        // Flatten lifts exceptions out of nested AggregateExceptions, so the handler sees the
        // original exception types.
        HandleExceptions(task.Exception.Flatten());
      }, m_cts.Token, TaskContinuationOptions.OnlyOnFaulted, sch);

      // Both continuations take the same token; if it is cancelled before they start, they are
      // cancelled too and no event is raised.
      t.ContinueWith(task => { this.RaiseSearchCompleteEvent(); }, m_cts.Token, TaskContinuationOptions.OnlyOnRanToCompletion,
        sch);
    }


    public void CancelSearch()
    {
      try 
      {
        // Calling this before any PerformSearch does nothing, and exceptions thrown by registered
        // cancellation callbacks are swallowed.
        if (m_cts != null) { m_cts.Cancel(true); }
      }
      catch { }
    }
    #endregion

    #region private methods
    /// <summary>
    /// Static, so one trace source is shared by every provider instance.
    /// </summary>
    protected static TraceSource tsSearch = new TraceSource("Client.Connectivity.AccountSearch");


    protected void RaiseSearchCompleteEvent()
    {
      if (OnSearchComplete != null) { OnSearchComplete(this, EventArgs.Empty); }
    }

    protected void RaiseSearchErrorEvent(string code, string msg)
    {
      if (OnSearchError != null) { OnSearchError(this, new AccountsSearchErrorEventArgs(code, msg)); }
    }
    #endregion
    
  }//AccountsSearchProvider class
}
