/*
 * Internal kind of credit limit message: sales or purchase.
 */
namespace Nortavex.Business.Sales
{
   internal enum MessageType
   {
      SalesCreditLimit,

      PurchaseCreditLimit
   }
}
