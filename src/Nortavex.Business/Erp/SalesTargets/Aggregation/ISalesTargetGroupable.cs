/*
 * Exposes the main group, group and personnel ids by which a sales target item can be grouped
 * during aggregation.
 */
namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;
   using OblaTec.BusinessSuite;
   using OblaTec.BusinessSuite.Sales;

   using Nortavex.Business.ERP.SalesTargets;

   public interface ISalesTargetGroupable
   {
      long MainGroupId { get; }

      long GroupId { get; }

      long PersonnelId { get; }
   }
}
