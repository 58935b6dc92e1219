/*
 * A list of TitleListItem references that adds nothing to List.
 */
using System.Collections.Generic;

namespace Nortavex.WS.Entities
{
    public class TitleList : List<TitleListItem>
    {
    }
}
