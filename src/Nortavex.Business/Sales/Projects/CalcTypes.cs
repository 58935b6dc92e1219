/*
 * Kinds of project calculation, fixed costs or effective, with the default values 0 and 1.
 */
namespace Nortavex.Business.Sales.Projects
{
   using OblaTec.BusinessSuite;
   using OblaTec.BusinessSuite.Sales.Documents;

   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;
   using OblaTec.BW2Browser.Forms;

   using Nortavex.ObjectModel;

   public enum CalcTypes
   {
      FixedCosts,

      Effective
   }
}
