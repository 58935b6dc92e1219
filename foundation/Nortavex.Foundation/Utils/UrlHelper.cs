namespace Nortavex.Utils
{
    public static class UrlHelper
    {
        /// <summary>
        /// The base address and the relative path joined by exactly one slash
        /// ("https://host/app/" and "/contracts/5" give "https://host/app/contracts/5").
        /// </summary>
        public static string Combine(string baseUrl, string relativePath)
        {
            if (string.IsNullOrEmpty(relativePath))
            {
                return baseUrl;
            }

            if (string.IsNullOrEmpty(baseUrl))
            {
                return relativePath;
            }

            return baseUrl.TrimEnd('/') + "/" + relativePath.TrimStart('/');
        }
    }
}
