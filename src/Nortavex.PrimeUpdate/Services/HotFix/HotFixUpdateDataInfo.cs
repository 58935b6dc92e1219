/*
 * Hotfix update request: the base update settings plus item file names and a distributive string.
 */
using Newtonsoft.Json;
using System;

namespace Nortavex.PrimeUpdate.Services.HotFix
{
    [Serializable]
    public class HotFixUpdateDataInfo: UpdateDataInfo
    {
        public string[] ItemFileNames { get; set; }
        public string Distributive { get; set; }
    }
}
