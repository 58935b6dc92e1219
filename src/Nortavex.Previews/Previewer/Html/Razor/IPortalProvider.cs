/*
 * Portal services for Razor views: translation by key, cached item texts in three lengths, Base64
 * icons at a given size, date range text, current user ID, portal GUID and HTML conversion.
 */
namespace Nortavex.Previews.Previewer.Html.Razor
{
    using System;

    public interface IPortalProvider
    {
        string GetTranslationText(string key);

        string GetItemTextShortFromCache(long itemId);

        string GetItemTextMediumFromCache(long itemId);

        string GetItemTextLongFromCache(long itemId);

        string GetIconBase64Encoded(string iconKey, int size);

        string GetDateTimeRangeInfo(DateTime start, DateTime end);

        long GetCurrentUserId();

        string GetPortalGuid();

        string ConvertToHtml(string source, string propertyName = null);
    }
}
