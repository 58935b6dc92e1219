/*
 * A list of TaskTitleListItem entries that adds nothing to List.
 */
using System.Collections.Generic;

namespace Nortavex.WS.Entities
{
    public class TaskTitleList : List<TaskTitleListItem>
    {
    }
}
