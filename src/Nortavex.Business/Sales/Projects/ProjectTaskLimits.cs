/*
 * Internal value pair holding a decimal limit and a decimal sum.
 */
namespace Nortavex.Business.Sales.Projects
{

   internal struct ProjectTaskLimits
   {
      public decimal limit;

      public decimal sum;
   }
}
