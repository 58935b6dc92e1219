/*
 * Item data passed to RemoveItem before a bar is deleted; setting Cancel keeps the bar.
 */
namespace Nortavex.Controls.Gantt {
  public class RemoveItemEventArgs : BaseItemEventArgs {

  }
}
