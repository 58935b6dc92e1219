/*
 * Job that runs the reorder-point calculation for each loaded reorder-point parameter set,
 * optionally narrowed by the Company_ID, CompanySite_ID and Warehouse_ID job parameters. A failure
 * for one product variant is traced and the loop moves on. The job stops early when the service is
 * stopping.
 */
using System;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.Business.Warehouse.Planning;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.Warehouse.Planning
{
   public class DemandCalculationJobCommand : JobCommandBase
   {
      protected static readonly TraceSource Trace = new TraceSource("Business.Logistics");

      public override void OnExecute()
      {
         UpdateJob("Starting demand calculation ...", 0, 0, 0, 0, JobNotificationIcon.ID.OK);
         var repository = ContainerFactory.GetItem<IWarehouseRepository>();
         var reorderPointCalculation = new ReorderPointCalculation(Portal, repository);
         var variants = repository.LoadReorderPointParameters();

         if (TryGetParameterAsInt64("Company_ID", out var companyId))
         {
            variants = variants.Where(x => x.CompanyId == companyId);
         }

         if (TryGetParameterAsInt64("CompanySite_ID", out var companySiteId))
         {
            variants = variants.Where(x => x.CompanySiteId == companySiteId);
         }

         if (TryGetParameterAsInt64("Warehouse_ID", out var warehouseId))
         {
            variants = variants.Where(x => x.WarehouseId == warehouseId);
         }

         // Materializes the filtered sequence so counting and the loop below enumerate it only
         // once.
         variants = variants.ToList();
         var count = variants.Count();
         Trace.Information($"Loaded [{count}] product disposition definitions of type [Order Point]");
         var processed = 0;
         foreach (var variant in variants)
         {
            if (Service.Stopping)
            {
               return;
            }

            try
            {
               reorderPointCalculation.Reorder(variant);
            }
            catch (Exception ex)
            {
               Trace.Error(ex, "Failed to calculate demand for product variant [" + Portal.Cache.GetItemTextShort(variant.ProductVariantId) + "]");
            }

            processed++;

            // The percent uses decimal division and then truncates, so 1 of 3 gives 33. The loop
            // runs only when count is at least one, so there is no division by zero.
            UpdateJob($"Processing {processed} from {count}: product variant {Portal.Cache.GetItemTextShort(variant.ProductVariantId)}", processed, 0, 0, (int)(100m * processed / count), JobNotificationIcon.ID.OK);
         }
      }
   }
}
