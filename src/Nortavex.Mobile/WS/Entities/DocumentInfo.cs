/*
 * Holds one document's data in public fields with no logic: its id and modified stamp, name,
 * subject, size and version, three employee references as TitleListItem, two dates and a favorite
 * flag.
 */
using System;

namespace Nortavex.WS.Entities
{
    public class DocumentInfo
    {
        public long id;
        public long modified;
        public string name;
        public string subject;
        public long size;
        public string version;
        public TitleListItem ownerEmployee;
        public TitleListItem createrEmployee;
        public DateTime documentCreated;
        public TitleListItem modifierEmployee;
        public DateTime documentModified;
        public bool isFavorite;
    }
}
