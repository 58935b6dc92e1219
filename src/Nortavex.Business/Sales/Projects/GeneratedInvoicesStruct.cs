/*
 * Internal mutable struct that carries one generated invoice, its DB script and its invoice lines
 * grouped by a long key; IInvoicesPostProcessing.SaveInvoices takes a list of these structs.
 */
namespace Nortavex.Business.Sales.Projects
{
   using System.Collections.Generic;

   using OblaTec.BW2Browser.Database;

   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;

   using OblaTec.BusinessSuite;
   using OblaTec.BusinessSuite.Sales;
   using OblaTec.BusinessSuite.Sales.Documents;

   internal struct GeneratedInvoicesStruct
   {
      public Invoice inv;

      public DBScript dbs;

      /// <summary>
      /// Copying the struct copies only this dictionary reference, so all copies share one
      /// dictionary.
      /// </summary>
      public Dictionary<long, List<BusinessItem>> invoiceLinesByProjectTask;
   }
}
