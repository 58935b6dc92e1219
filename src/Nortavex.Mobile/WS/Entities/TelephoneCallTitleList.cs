/*
 * A list of TelephoneCallTitleListItem entries that adds nothing to List.
 */
using System.Collections.Generic;

namespace Nortavex.WS.Entities
{
    public class TelephoneCallTitleList : List<TelephoneCallTitleListItem>
    {
    }
}
