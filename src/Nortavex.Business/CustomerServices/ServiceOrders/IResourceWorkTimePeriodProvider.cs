/*
 * Extends the resource time period provider with a call that returns the work time periods between
 * a start date and an end date as a collection.
 */
namespace Nortavex.Business.CustomerServices.ServiceOrders
{
   using System;


   public interface IResourceWorkTimePeriodProvider : Nortavex.Controls.ResourceDisposition.IResourceTimePeriodProvider
   {
      System.Collections.Generic.ICollection<Nortavex.Controls.ResourceDisposition.TimePeriodInfo> GetWorkTimes(System.DateTime start, System.DateTime end);
   }
}
