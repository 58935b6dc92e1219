namespace Nortavex.Business.Finance.Processing.ManualMatching
{
   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;
   using OblaTec.BW2Browser.ItemValidator;
   using OblaTec.BW2Browser.Sessions;
   using OblaTec.BW2Business;
   using OblaTec.BusinessSuite;
   using OblaTec.BusinessSuite.Financial;
   using OblaTec.BusinessSuite.Financial.BalanceOperations;
   using OblaTec.BusinessSuite.Payroll;
   using OblaTec.BusinessSuite.Sales.Documents.Extensions;

   using Nortavex.Controls.Finance.Processing.ManualMatching;
   using Nortavex.Controls.Finance.Processing.ManualMatching.Filters;
   using Nortavex.Controls.Finance.Processing.ManualMatching.MenuControllers;
   using Nortavex.Controls.Finance.Processing.ManualMatching.StatementLineBankTransfer;
   using Nortavex.Controls.Finance.Processing.ManualMatching.StatementLinesLookupController;
   using Nortavex.Core;
   using Nortavex.Core.Extensions;
   using Nortavex.Core.Logging;
   using Nortavex.Core.Logging.Levels;
   using Nortavex.Core.Shortcuts;
   using Nortavex.Extensions;
   using Nortavex.Localization;
   using Nortavex.ObjectModel;
   using Nortavex.ValueControls;

   using AggregationHelper = Nortavex.Business.Finance.Processing.ManualMatching.AggregationHelper;

   /// <summary>
   /// Kinds of builder menu entries in manual matching.
   /// </summary>
   public enum AddBuilderMenuType
   {
      /// <summary>
      /// Matches the statement line to an existing document.
      /// </summary>
      MatchToDocument,

      /// <summary>
      /// Creates an entry from an existing document.
      /// </summary>
      CreateFromDocument,

      /// <summary>
      /// Creates a new document.
      /// </summary>
      CreateDocument
   }
}
