/*
 * Carries a single count value for events that report a changed count.
 */
using System;

namespace Nortavex.Business.Common
{
    public class CountChangedEventArgs : EventArgs
    {
        public int Count { get; set; }

        public CountChangedEventArgs(int count)
        {
            Count = count;
        }
    }
}
