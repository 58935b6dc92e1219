/*
 * Job step that turns a comment, identified by the CommentGuid job parameter, into a user
 * notification. The GUID is resolved to an item ID, the item is opened as a Comment object and
 * handed to the registered comment-notification service. The item is closed afterwards even if the
 * service throws.
 */
using System;
using System.Diagnostics;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.Business.Common;

namespace Nortavex.Business.Job.Common.UserNotifications
{
   public class CreateCommentNotificationJobCommand : JobCommandBase
   {
      private static readonly TraceSource trace = new TraceSource("Portal.Service.JobEngine");

      public override void OnExecute()
      {
         var guid = this.Params["CommentGuid"];

         // A missing or empty parameter fails the job before any lookup is made.
         if (string.IsNullOrEmpty(guid))
         {
            throw new ArgumentException($"{nameof(CreateCommentNotificationJobCommand)} requires a valid comment guid");
         }

         var id = base.Portal.GetItemIDbyGUID(guid);
         var item = base.Portal.OpenItem(id, Business.Constants.Common.Objects.Comment.Id, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);

         try
         {
            ContainerFactory.GetItem<IUserCommentNotificationService>().CreateUserNotification(item);
         }
         finally
         {
            OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(item);
         }
      }
   }
}
