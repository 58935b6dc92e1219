namespace Nortavex.Business.Common.UserNotifications
{
   using System.Collections.Concurrent;

   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;
   using OblaTec.BW2Browser.Forms.MenuEngine;
   using OblaTec.BW2Browser.ValueControls;

   using OblaTec.BusinessSuite.SystemNotifications;

   using Newtonsoft.Json;

   using Nortavex.CPortalIntegration.Managers;

   /// <summary>
   /// Kind of item change that triggers a user notification update.
   /// </summary>
   internal enum UserNotificationUpdateType
   {
      ItemCreated,

      ItemUpdated,

      ItemDeleted
   }
}
