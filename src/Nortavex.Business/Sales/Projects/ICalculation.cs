/*
 * Creates invoice lines for an invoice from arrays of boids and ids.
 */
namespace Nortavex.Business.Sales.Projects
{
   using System.Collections.Generic;

   using OblaTec.BW2Browser.BusinessObjects;

   using OblaTec.BusinessSuite.Sales.Documents;

   public interface ICalculation
   {
      List<BusinessItem> CreateInvoiceLines(long[] boids, long[] ids, Invoice invoice);
   }
}
