/*
 * Campaign bookmark name; ReadCampaignBookmark repeats this text as a literal.
 */
namespace Nortavex.Workflows.Business
{
    public static class BookmarkNames
    {
        public const string CampaignBookmarkName = "CampaignBookmark";
    }
}
