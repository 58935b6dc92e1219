/*
 * Lowercase string keys for ribbon groups; as const members they are fixed, and code comparing
 * group keys must use these exact spellings.
 */
namespace Nortavex.Controls.Navigation
{
    internal static class RibbonGroups
    {
        public const string AdditionalRelations = "additionalrelations";
        public const string Identifiers = "identifiers";

        /// <summary>
        /// Document-specific counterparts of the two keys above, each the same key with a
        /// "document" prefix.
        /// </summary>
        public const string DocumentIdentifiers = "documentidentifiers";
        public const string DocumentAdditionalRelations = "documentadditionalrelations";
        public const string PropertyChange = "propertychange";

        /// <summary>
        /// Группа "Reports" на ленте Обзор.
        /// </summary>
        public const string ReportsMenu = "reportsmenu";
    }
}
