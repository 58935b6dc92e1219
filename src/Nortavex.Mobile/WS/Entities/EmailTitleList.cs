/*
 * A list of EmailTitleListItem entries that adds nothing to List.
 */
using System.Collections.Generic;

namespace Nortavex.WS.Entities
{
    public class EmailTitleList : List<EmailTitleListItem>
    {
    }
}
