/*
 * Internal post-processing of generated invoices: saves a list of them and returns an int, and
 * records a limit and a sum with an optional project task id that defaults to 0.
 */
namespace Nortavex.Business.Sales.Projects
{
   using System.Collections.Generic;

   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.Database;

   using OblaTec.BusinessSuite;

   using BusinessItem = OblaTec.BW2Browser.BusinessObjects.BusinessItem;

   internal interface IInvoicesPostProcessing
   {
      int SaveInvoices(List<GeneratedInvoicesStruct> generatedInvoices);

      void SetSumAndLimit(decimal limit, decimal sum, long projectTaskID = 0);
   }
}
