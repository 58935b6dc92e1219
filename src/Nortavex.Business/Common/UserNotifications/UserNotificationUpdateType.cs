/*
 * Internal kind of item change behind a user notification update: created, updated or deleted,
 * with the default values 0, 1 and 2.
 */
namespace Nortavex.Business.Common.UserNotifications
{
   using System.Collections.Concurrent;

   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;


   using Newtonsoft.Json;


   internal enum UserNotificationUpdateType
   {
      ItemCreated,

      ItemUpdated,

      ItemDeleted
   }
}
