/*
 * Stages of one data exchange, from creation to completed processing.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
   public enum DataExchangeState
   {
      Created = 0,
      RequestSent = 1,
      DataRetrieved = 2,
      ProcessingComplete = 3,
   }
}
