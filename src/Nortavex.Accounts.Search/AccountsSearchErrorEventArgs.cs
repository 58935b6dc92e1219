/*
 * Carries a code string and a message for the search error event; both are set once in the
 * constructor and exposed as readonly fields.
 */
using System;

namespace Nortavex.Accounts.Search
{
  public class AccountsSearchErrorEventArgs: EventArgs
  {
    public readonly string Code;
    public readonly string Message;

    public AccountsSearchErrorEventArgs(string code, string msg)
    {
      Code = code;
      Message = msg;
    }

  }//AccountsSearchErrorEventArgs
}
