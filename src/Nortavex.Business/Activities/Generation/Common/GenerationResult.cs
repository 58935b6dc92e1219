/*
 * Pairs the guid given at construction with a list of detached serial letter guids that starts
 * empty and is filled by callers.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Activities.Generation.Common
{
    public class GenerationResult
    {
        public string Guid { get; private set; }
        public List<string> DetachedSerialLetterGuids { get; private set; }

        public GenerationResult(string guid)
        {
            Guid = guid;
            DetachedSerialLetterGuids = new List<string>();
        }
    }
}
