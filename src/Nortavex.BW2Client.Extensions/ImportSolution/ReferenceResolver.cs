/*
 * Collects SQL statements handed in by importers. On Resolve, it first passes the script's
 * "ImportResolveLater" entry to ResolveStruct when that entry is an ArrayList, then appends each
 * collected statement to the script in the order added.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.BW2Client.Extensions.ImportSolution
{
    class ReferenceResolver : IReferenceResolver
    {
        private readonly ICollection<string> items = new List<string>();

        public void AddItem(string resolveSQL)
        {
            items.Add(resolveSQL);
        }

        public void Resolve(DBScript script)
        {
            script.AddMark("Resolving items");
            if (script["ImportResolveLater"] is ArrayList list)
            {
                ResolveStruct.Resolve(script.Portal, script, list);
            }
            if (items.Any())
            {
                foreach (var query in items)
                {
                    script.AddSQL(query);
                }
            }
        }
    }
}
