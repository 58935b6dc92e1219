/*
 * A list of hotfix file paths for one solution, with that solution's portal GUID, version and
 * opened item.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.PrimeUpdate.Services.HotFix
{
    class HotFixSolutionItems : List<string>
    {
        public string PortalGuid { get; set; }
        public string Version { get; set; }
        public IUpdateContextItem Solution { get; set; }
    }
}
