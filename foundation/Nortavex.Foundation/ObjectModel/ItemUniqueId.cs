using System;

namespace Nortavex.ObjectModel
{
    /// <summary>
    /// Names one item: its record id and business object id, or, for an item not saved yet, the
    /// guid it is saved under. Two ids name the same item when their record ids match (and their
    /// business object ids, where both have one), or, while neither has a record id, when their
    /// guids match. An empty id (no record id, no guid) names no item and so equals no id.
    /// </summary>
    [Serializable]
    public struct ItemUniqueId : IEquatable<ItemUniqueId>
    {
        public static readonly ItemUniqueId Empty = default(ItemUniqueId);

        public ItemUniqueId(long id)
            : this(id, 0L, null)
        {
        }

        public ItemUniqueId(long id, long boid)
            : this(id, boid, null)
        {
        }

        public ItemUniqueId(long id, long boid, string guid)
        {
            this.Id = id;
            this.Boid = boid;
            this.Guid = guid;
        }

        /// <summary>
        /// An item known by its guid only, before it is saved.
        /// </summary>
        public ItemUniqueId(string guid)
            : this(0L, 0L, guid)
        {
        }

        public long Id { get; }

        public long Boid { get; }

        public string Guid { get; }

        /// <summary>
        /// True when the id names no item: no record id and no guid.
        /// </summary>
        public bool IsEmpty => this.Id == 0L && string.IsNullOrEmpty(this.Guid);

        public static bool operator ==(ItemUniqueId left, ItemUniqueId right)
        {
            return left.Equals(right);
        }

        public static bool operator !=(ItemUniqueId left, ItemUniqueId right)
        {
            return !left.Equals(right);
        }

        public bool Equals(ItemUniqueId other)
        {
            if (this.Boid != 0L && other.Boid != 0L && this.Boid != other.Boid)
            {
                return false;
            }

            if (this.Id != 0L || other.Id != 0L)
            {
                return this.Id == other.Id;
            }

            return !string.IsNullOrEmpty(this.Guid) && string.Equals(this.Guid, other.Guid, StringComparison.OrdinalIgnoreCase);
        }

        public override bool Equals(object obj)
        {
            return obj is ItemUniqueId && this.Equals((ItemUniqueId)obj);
        }

        public override int GetHashCode()
        {
            if (this.Id != 0L)
            {
                return this.Id.GetHashCode();
            }

            return string.IsNullOrEmpty(this.Guid) ? 0 : StringComparer.OrdinalIgnoreCase.GetHashCode(this.Guid);
        }

        public override string ToString()
        {
            return this.Id != 0L ? this.Id + "/" + this.Boid : (this.Guid ?? string.Empty) + "/" + this.Boid;
        }
    }
}
