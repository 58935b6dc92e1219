/*
 * Job that creates geocoding requests for accounts that have none yet. LoadAddressData reads those
 * accounts into memory with one SQL query. Process then enqueues them through the geocoding
 * service in batches, each written by its own database script, while reporting progress. Any
 * failure is traced and marks the job as failed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.Business.Location;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Job.GeoCoding
{
   public class GeocodingRequestMigrationJobCommand : JobCommandBase
   {
      private static readonly TraceSource ts = new TraceSource("Connectivity.Osm");

      public override void OnExecute()
      {
         try
         {
            this.UpdateJob("Collecting data...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
            var addresses = LoadAddressData();
            this.UpdateJob("Processing...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
            Process(addresses);
         }
         catch (Exception e)
         {
            // Batches executed before the failure are not undone by this handler.
            this.UpdateJob("Failed", -1, -1, -1, -1, JobNotificationIcon.ID.Error);
            ts.Error(e, "Failed to create geocoding requests during migration");
         }
      }

      private IEnumerable<AddressData> LoadAddressData()
      {
         // Selects only rows of the Account business object that have no geocoding request entry,
         // so accounts already queued are left out.
         var sql = $@"SELECT Account_ID, Account_BOID, Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID 
    FROM terpAccounts
    WHERE NOT EXISTS (SELECT 1 FROM terpGeocodingRequests WHERE Account_ID = GeocodingRequest_Item_ID)
    AND Account_BOID = {Constants.Accounts.Objects.Account.Id}";

         var table = this.Portal.GetTableNoCacheUpdate(sql);

         var addresses = new List<AddressData>();
         for (int i = 0; i < table.RowCount; i++)
         {
            var address = new AddressData(new Business.Common.PostalAddress
            {
               Street = table.GetValueAsString(i, "Account_Street"),
               HouseNumber = table.GetValueAsString(i, "Account_HouseNumber"),
               City = table.GetValueAsString(i, "Account_City")
            }, new ItemUniqueId(table.GetValueAsInt64(i, "Account_ID"), table.GetValueAsInt64(i, "Account_BOID")));
            addresses.Add(address);
         }

         return addresses;
      }

      private void Process(IEnumerable<AddressData> addresses)
      {
         const int batch = 1000;
         var processed = 0;
         var total = addresses.Count();

         // CreateGeocodingRequests
         var geocodingService = ContainerFactory.GetItem<IGeocodingService>();
         while (addresses.Any())
         {
            // Each batch runs in its own transaction with server events and automatic cache
            // updates switched off, and is executed before the next batch is built.
            using (var dbScript = this.Portal.CreateDBScript())
            {
               dbScript.AddBeginTransaction();
               dbScript.AddCommitAllTransactionsOnExecute();
               dbScript.SuppressServerEvents = true;
               dbScript.AutomaticCacheUpdate = false;
               foreach (var address in addresses.Take(batch))
               {
                  geocodingService.EnqueueGeocodingRequest(dbScript, address, GeocodingServicePriority.Migration);
               }

               dbScript.Execute();
            }

            // Skip chains onto the previous sequence; the loop ends when nothing remains.
            addresses = addresses.Skip(batch);
            processed += batch;
            // Clamps the counter on the last batch: with 2500 addresses it reads 1000, 2000, then
            // 2500 instead of 3000, giving 40, 80 and 100 percent.
            processed = Math.Min(processed, total);

            this.UpdateJob($"Creating geocoding requests.... Processed {processed} / {total} items", -1, -1, -1, 100 * processed / total, JobNotificationIcon.ID.OK);
         }
      }
   }
}
