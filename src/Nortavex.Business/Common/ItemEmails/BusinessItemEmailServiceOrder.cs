/*
 * Order values for item e-mail services, from 30 down to 5; BusinessItemEmailService starts every
 * instance at OrderAnyItem.
 */
namespace Nortavex.Business.Common.ItemEmails
{
   using System.Collections.Concurrent;

   using OblaTec.BW2Browser.BusinessObjects;



   public static class BusinessItemEmailServiceOrder
   {
      public const int OrderAnyItem = 30;

      public const int OrderItemInGroup = 20;

      /// <summary>
      /// Five below its base: 20 − 5 = 15.
      /// </summary>
      public const int OrderItemInGroupCustomization = OrderItemInGroup - 5;

      public const int OrderItemExact = 10;

      public const int OrderItemExactCustomization = OrderItemExact - 5;
   }
}
