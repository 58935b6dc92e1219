/*
 * Read-only result of a hotfix lookup: item file paths, the package update folder and the matched
 * version, each set once by the constructor.
 */
using System;

namespace Nortavex.PrimeUpdate
{
    public class HotFixItems
    {
        public HotFixItems(string[] bw2Items, string cPortalDistr, Version version)
        {
            Bw2Items = bw2Items;
            CPortalDistr = cPortalDistr;
            Version = version;
        }

        public string[] Bw2Items { get; }

        public string CPortalDistr { get; }

        public Version Version { get; }
    }
}
