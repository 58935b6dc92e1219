/*
 * Describes an identifier to create or link by parent identifier id, code and caption. Equals and
 * GetHashCode use only the parent id and the code, so two instances differing only in Caption
 * count as the same identifier.
 */
using System;

namespace Nortavex.Connectivity.DataImport
{
    public class IdentifierInfo : IEquatable<IdentifierInfo>
    {
        public Int64 ParentIdentifierId { get; set; }

        public String Code { get; set; }

        public String Caption { get; set; }

        public bool Equals(IdentifierInfo other)
        {
            if (other == null) return false;
            if (Object.ReferenceEquals(this, other)) return true;

            return Code.Equals(other.Code)
                && ParentIdentifierId == other.ParentIdentifierId;
        }

        public override int GetHashCode()
        {
            return ParentIdentifierId.GetHashCode() ^ (Code == null ? 0 : Code.GetHashCode());
        }
    }
}
