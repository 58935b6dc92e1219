/*
 * A list of EmailAccount entries that adds nothing to List.
 */
using System.Collections.Generic;

namespace Nortavex.WS.Entities
{
    public class EmailAccounts : List<EmailAccount>
    {
    }
}
