/*
 * Declares a contract for creating a business item copy, optionally tied to a related item id and
 * a DBScript, plus one bookmark info kind.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Workflows
{
	public interface ITemplateSelector
	{
		OblaTec.BW2Browser.BusinessObjects.BusinessItem CreateCopy(DBScript dbs, long relatedItemId = 0);
		OblaTec.BW2Browser.BusinessObjects.BusinessItem CreateCopy(long relatedItemId);
	}

	public enum BookmarkAdditionalInfoTypes : byte
	{
		ServiceRequestStatus
	}
}
