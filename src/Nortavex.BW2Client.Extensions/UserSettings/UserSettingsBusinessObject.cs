/*
 * Identifies a settings entry by business object guid and browse-layout flag, with value equality
 * so it can key the dictionaries and lookups used by the storages.
 */
namespace Nortavex.BW2Client.Extensions.UserSettings
{
	public class UserSettingsBusinessObject
	{
		public string BusinessObjectGuid { get; }

		public bool IsBrowseLayout { get; }

		public UserSettingsBusinessObject(string businessObjectGuid, bool isBrowseLayout)
		{
			BusinessObjectGuid = businessObjectGuid;
			IsBrowseLayout = isBrowseLayout;
		}

		public override string ToString()
		{
			// For guid "abc" this gives "abc-browse" with the flag set and "abc" without it.
			return BusinessObjectGuid + (IsBrowseLayout ? "-browse" : "");
		}

		public override bool Equals(object obj)
		{
			var item = obj as UserSettingsBusinessObject;

			if (item == null)
			{
				return false;
			}

			// The guid comparison is ordinal and case-sensitive.
			return string.Equals(BusinessObjectGuid, item.BusinessObjectGuid) && IsBrowseLayout == item.IsBrowseLayout;
		}

		public override int GetHashCode()
		{
			return BusinessObjectGuid.GetHashCode() ^ IsBrowseLayout.GetHashCode();
		}
	}
}
