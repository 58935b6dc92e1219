/*
 * A list of appointment list items, with no members added to List.
 */
using System.Collections.Generic;

namespace Nortavex.WS.Entities
{
    public class AppointmentTitleList : List<AppointmentTitleListItem>
    {
    }
}
