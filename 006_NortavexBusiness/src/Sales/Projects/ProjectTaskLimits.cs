namespace Nortavex.Business.Sales.Projects
{
   using OblaTec.BusinessSuite.Financial;

   /// <summary>
   /// Limit and running sum for one project task.
   /// </summary>
   internal struct ProjectTaskLimits
   {
      public decimal limit;

      public decimal sum;
   }
}
