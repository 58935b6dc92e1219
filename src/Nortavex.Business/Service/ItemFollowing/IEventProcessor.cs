/*
 * Processes an item event against nested concurrent subscription maps, keyed first by long, then
 * by string, and finally mapping long to long.
 */
namespace Nortavex.Business.Service.ItemFollowing
{
   using System.Collections.Concurrent;
   using OblaTec.BW2Browser;

   internal interface IEventProcessor
   {
      void ProcessItemEvent(ConcurrentDictionary<long, ConcurrentDictionary<string, ConcurrentDictionary<long, long>>> assignmentEventSubscriptions, ItemEventArgs eventArgs);
   }
}
