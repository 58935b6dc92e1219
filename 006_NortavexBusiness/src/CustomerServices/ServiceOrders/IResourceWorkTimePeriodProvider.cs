namespace Nortavex.Business.CustomerServices.ServiceOrders
{
   using System;

   using Nortavex.Business.Resources;
   using Nortavex.Business.Resources.Scheduling;

   /// <summary>
   /// Adds work-time lookup on top of the resource time period provider.
   /// </summary>
   public interface IResourceWorkTimePeriodProvider : Nortavex.Controls.ResourceDisposition.IResourceTimePeriodProvider
   {
      System.Collections.Generic.ICollection<Nortavex.Controls.ResourceDisposition.TimePeriodInfo> GetWorkTimes(System.DateTime start, System.DateTime end);
   }
}
