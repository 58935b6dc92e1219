/*
 * Options that SpreadSheetControl.ApplySettings copies onto the spreadsheet view; column and row
 * headers both default to shown.
 */
namespace Nortavex.Controls.SpreadSheet
{
   public class SpreadSheetControlSettings
   {
      public bool ShowColumnHeaders { get; set; }

      public bool ShowRowHeaders { get; set; }

      public SpreadSheetControlSettings()
      {
         ShowColumnHeaders = true;
         ShowRowHeaders = true;
      }
   }
}
