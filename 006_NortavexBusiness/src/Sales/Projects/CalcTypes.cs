namespace Nortavex.Business.Sales.Projects
{
   using OblaTec.BusinessSuite;
   using OblaTec.BusinessSuite.Sales.Documents;
   using OblaTec.BusinessSuite.Sales.Items;
   using OblaTec.BusinessSuite.Sales.Projects;
   using OblaTec.BusinessSuite.Sales.Documents.Projects;

   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;
   using OblaTec.BW2Browser.Forms;
   using OblaTec.BW2Browser.Models;
   using OblaTec.BW2Browser.Sessions;
   using OblaTec.BW2Browser.ModelProviders;

   using Nortavex.ObjectModel;
   using Nortavex.Core.Extensions;
   using Nortavex.Localization;

   /// <summary>
   /// How a project calculation values its work.
   /// </summary>
   public enum CalcTypes
   {
      FixedCosts,

      Effective
   }
}
