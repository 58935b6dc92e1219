/*
 * Job that handles one queued geocoding request per run and reschedules itself to pace those
 * requests. When geocoding is enabled, it dequeues an address and asks the geocoding provider for
 * coordinates. It writes them to the owning item through IGeocodable and removes the request from
 * the queue. The next run comes after RequestInterval seconds on success, by configuration when
 * the queue is empty, and fifteen minutes later after a provider failure.
 */
using System;
using System.Diagnostics;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using static Nortavex.Business.Constants.Accounts;
using Nortavex.Business.Location;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.GeoCoding
{
   public class GeoCodeAddressJobCommand : JobCommandBase
   {
      private const int RescheduleDelayOnErrorMinutes = 15;
      private static readonly TraceSource ts = new TraceSource("Connectivity.Osm");

      public override void OnExecute()
      {
         if (!Registry.EnableGeocodingService.Value)
         {
            UpdateJob("Geocoding not enabled", -1, -1, -1, -1, JobNotificationIcon.ID.Error);
            return;
         }

         UpdateJob("Processing...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
         // A missing or non-numeric RequestInterval falls back to 60 seconds between requests.
         if (!long.TryParse(Params["RequestInterval"], out var requestInterval))
            requestInterval = 60;

         var geocodingService = ContainerFactory.GetItem<IGeocodingService>();
         var addressData = geocodingService.DequeueGeocodingRequest();
         if (addressData is null)
         {
            UpdateJob("Waiting...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
            RescheduleByConfiguration();
            // Uses the engine's default delay when configuration sets none, so the job runs again
            // to look at the queue.
            if (!IsRescheduled)
            {
               RescheduleFromNow = GetDefaultRescheduleFromNow();
            }

            return;
         }

         try
         {
            var geocodingProvider = ContainerFactory.GetItem<IGeocodingProvider>();
            // The asynchronous provider call is blocked on, because OnExecute is synchronous.
            var coordinates = geocodingProvider.GetCoordinatesAsync(addressData).GetAwaiter().GetResult();

            if (coordinates != null)
            {
               SetCoordinate(addressData.Id.Id, coordinates);
            }
            else
            {
               ts.Warning("Nominatim could not determine the coordinates from the specified data. City:" + addressData.Address.City + ", Street:" + addressData.Address.Street + ", HouseNumber:" + addressData.Address.HouseNumber);
            }

            // The request leaves the queue whether or not coordinates were found. This also
            // happens when saving failed, because SetCoordinate logs its own errors instead of
            // throwing.
            geocodingService.RemoveFromQueue(addressData.Id.Id);
            RescheduleFromNow = TimeSpan.FromSeconds(requestInterval);
         }
         catch (BW2CancelledException)
         {
            this.Portal.Trace.Log("Job has been cancelled", this);
            this.Status = ResultCode.Interrupted;
         }
         catch (Exception e)
         {
            ts.Error(e, $"Failed to geocode address [{addressData.Id.Id}]. The job is paused for {RescheduleDelayOnErrorMinutes} minutes: {e.Message}");
            UpdateJob("Geocoding failed. Job paused", 0, 0, 0, 0, JobNotificationIcon.ID.Warning);
            // RemoveFromQueue was skipped, so the request stays queued for a later run after the
            // pause.
            this.Status = ResultCode.Scheduled;
            RescheduleFromNow = TimeSpan.FromMinutes(RescheduleDelayOnErrorMinutes);
         }
      }

      private void SetCoordinate(long id, System.Device.Location.GeoCoordinate coordinate)
      {
         BusinessItem item = null;
         try
         {
            // The item is opened for write. A non-geocodable type raises an error that the catch
            // below only logs, and the finally closes the item whenever the save did not.
            item = Portal.OpenItem(id, BusinessItem.OpenStyle.OpenForWrite);
            var iGeocodable = item as Business.Location.IGeocodable;
            if (!(item is Business.Location.IGeocodable))
            {
               throw new ArgumentException($"Unsupported business object type. Boid: [{item.BusinessObject.ID}]");
            }

            iGeocodable.SetCoordinate(coordinate);

            item.SaveAndClose();
         }
         catch (Exception e)
         {
            ts.Error(e, $"Failed to save coordinate to address [{id}]: {e.Message}. Reschedule address again");
         }
         finally
         {
            if (!BusinessItem.IsNullOrClosed(item))
            {
               item.Close();
            }
         }
      }
   }
}
