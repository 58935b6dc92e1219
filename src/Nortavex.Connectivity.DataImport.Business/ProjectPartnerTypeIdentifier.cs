/*
 * Represents pairs of project partner type id and identifier id, plus a set of such pairs that
 * round-trips through a semicolon separated string. Each pair looks up the partner type's
 * dimension code from the portal cache when it is constructed and rejects an identifier id of 0.
 * Equality uses only the two ids, so the collection's HashSet keeps one entry per pair, and
 * removing by ids finds the entry added earlier.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class ProjectPartnerTypeIdentifier
    {
        public readonly long IdentifierId;
        public readonly long PartnerTypeId;
        public readonly string PartnerTypeCode;

        public ProjectPartnerTypeIdentifier(long partnerTypeId, long identifierId)
        {
            if (identifierId == 0)
            {
                throw new ArgumentException("Project partner type identifier requires a valid identifier id");
            }

            PartnerTypeId = partnerTypeId;
            IdentifierId = identifierId;
            // The code is read at construction, so even Remove(long, long) triggers a cache
            // lookup.
            PartnerTypeCode = Portal.CurrentInstance.Cache.GetItemText(partnerTypeId, "[{Dimension_Code}]");
        }

        public override bool Equals(object obj)
        {
            var other = obj as ProjectPartnerTypeIdentifier;

            if (other == null)
            {
                return false;
            }

            // PartnerTypeCode is left out because the constructor derives it from PartnerTypeId.
            return this.IdentifierId == other.IdentifierId && this.PartnerTypeId == other.PartnerTypeId;
        }

        public override int GetHashCode()
        {
            // XOR of the two ids cast to int; for example, 5 and 3 give 6, and equal pairs always
            // hash alike.
            return (int)(this.IdentifierId ^ this.PartnerTypeId);
        }
    }

    public class ProjectPartnerTypeIdentifierCollection : IEnumerable<ProjectPartnerTypeIdentifier>
    {
        private HashSet<ProjectPartnerTypeIdentifier> m_Values;

        public ProjectPartnerTypeIdentifierCollection()
        {
            m_Values = new HashSet<ProjectPartnerTypeIdentifier>();
        }

        public void Add(long partnerTypeId, long identifierId)
        {
            Add(new ProjectPartnerTypeIdentifier(partnerTypeId, identifierId));
        }

        public void Add(ProjectPartnerTypeIdentifier value)
        {
            m_Values.Add(value);
        }

        public void Remove(long partnerTypeId, long identifierId)
        {
            Remove(new ProjectPartnerTypeIdentifier(partnerTypeId, identifierId));
        }

        public void Remove(ProjectPartnerTypeIdentifier value)
        {
            m_Values.Remove(value);
        }

        #region IEnumerable<ProjectPartnerTypeIdentifier> Members

        public IEnumerator<ProjectPartnerTypeIdentifier> GetEnumerator()
        {
            return m_Values.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return m_Values.GetEnumerator();
        }

        #endregion

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            foreach (ProjectPartnerTypeIdentifier value in this.m_Values)
            {
                // Example: pairs (5,12) and (7,30) give "5;12;7;30;", in the order the HashSet
                // enumerates them.
                sb.Append(value.PartnerTypeId).Append(';').Append(value.IdentifierId).Append(';');
            }

            return sb.ToString();
        }

        public static ProjectPartnerTypeIdentifierCollection Parse(String s)
        {
            ProjectPartnerTypeIdentifierCollection result = new ProjectPartnerTypeIdentifierCollection();

            // Null or empty input gives an empty collection.
            if (!String.IsNullOrEmpty(s))
            {
                // Empty tokens are dropped, so the trailing ';' written by ToString and doubled
                // separators are accepted.
                String[] tokens = s.Split(new Char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);

                // Tokens must come as (partner type id, identifier id) pairs, so "5;12;7", with
                // three tokens, fails.
                if (tokens.Length % 2 != 0)
                {
                    throw new FormatException(String.Format("Cannot parse [{0}] to role identifier collection. Number of semicolon separated tokens should be even", s));
                }

                for (int i = 0; i < tokens.Length; i += 2)
                {
                    long longValueId;

                    if (!Int64.TryParse(tokens[i], out longValueId))
                    {
                        throw new FormatException(String.Format("Cannot parse [{0}] to role identifier collection. Token [{1}] is not a valid project partner type id", s, tokens[i]));
                    }

                    long identifierId;

                    if (!Int64.TryParse(tokens[i + 1], out identifierId))
                    {
                        throw new FormatException(String.Format("Cannot parse [{0}] to role identifier collection. Token [{1}] is not a valid project partner type id", s, tokens[i + 1]));
                    }

                    // An identifier id of 0 makes the constructor throw ArgumentException rather
                    // than FormatException.
                    result.Add(longValueId, identifierId);
                }
            }

            return result;
        }
    }
}
