/*
 * Converts an ItemUniqueId into either a property value or an SQL subquery. In both cases a
 * non-zero numeric Id takes precedence over the GUID.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using System;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    internal static class ItemUniqueIdExtensions
    {
        /// <summary>
        /// Strict form of the conversion below: an identity with Id 0 and an empty GUID raises
        /// ArgumentException instead of returning null.
        /// </summary>
        public static object ToPropertyValue(this ItemUniqueId itemUniqueId)
        {
            var value = itemUniqueId.ToPropertyValueAllowEmpty();
            if (value == null)
            {
                throw new ArgumentException();
            }
            return value;
        }

        /// <summary>
        /// Returns Id when it is non-zero; otherwise returns a ResolveID built from the identity
        /// when the GUID is non-empty; otherwise returns null.
        /// </summary>
        public static object ToPropertyValueAllowEmpty(this ItemUniqueId itemUniqueId)
        {
            if (itemUniqueId.Id != 0)
            {
                return itemUniqueId.Id;
            }
            else if (!string.IsNullOrEmpty(itemUniqueId.Guid))
            {
                return new ResolveID(itemUniqueId);
            }
            
            return null;
        }

        /// <summary>
        /// Returns a one-row subquery that yields Item_Id. For example, Id 42 gives "(SELECT 42 AS
        /// Item_Id)". With Id 0, the GUID is looked up in tbw2Items after being passed through
        /// CDBStr. When neither is set, it throws.
        /// </summary>
        public static string ToQuerySubString(this ItemUniqueId itemUniqueId){
            if (itemUniqueId.Id != 0)
            {
                return "(SELECT " + itemUniqueId.Id + " AS Item_Id)";
            }
            else if (!string.IsNullOrEmpty(itemUniqueId.Guid))
            {
                return "(SELECT Item_Id FROM tbw2Items WHERE Item_GUID = " + BW2GlobalModule.CDBStr(itemUniqueId.Guid) + ")";
            }

            throw new ArgumentException();
        }
    }
}
