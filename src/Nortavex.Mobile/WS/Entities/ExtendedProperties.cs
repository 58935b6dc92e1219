using System.Collections.Generic;

namespace Nortavex.WS.Entities
{
    /// <summary>
    /// Further properties of an activity, by name; they travel unchanged between the web service
    /// and the mobile entities.
    /// </summary>
    public class ExtendedProperties : Dictionary<string, string>
    {
    }
}
