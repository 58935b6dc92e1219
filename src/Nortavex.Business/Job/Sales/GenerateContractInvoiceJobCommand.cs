/*
 * Job that generates the invoice for one contract identified by the id and boid parameters. It
 * reports start and completion texts in the job user's language. Every failure is caught and shown
 * as an error on the job rather than rethrown.
 */
using System;
using System.Threading;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.Business.Sales.Contracts;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Job.Sales
{
   public class GenerateContractInvoiceJobCommand : JobCommandBase
   {
      private Lazy<int> languageNumberLazy;

      public override void Initialize()
      {
         base.Initialize();
         // A thread-safe lazy lookup, so the user's language number is read once, when the first
         // text is translated.
         languageNumberLazy = new Lazy<int>(() => this.Portal.TryGetUserLanguageNumber(User_ID), true);
      }

      public override void OnExecute()
      {
         base.OnExecute();
         var number = string.Empty;
         var boid = ItemUniqueId.Empty;

         try
         {
            if (!long.TryParse(this.Params["id"], out long id))
            {
               throw new ArgumentException("Cannot parse param ID!", "id");
            }

            if (!long.TryParse(this.Params["boid"], out long boid_id))
            {
               throw new ArgumentException("Cannot parse param BOID!", "boid");
            }

            boid = new ItemUniqueId(id, boid_id);
            number = this.Params["number"];
            if (number.IsEmpty())
            {
               // Without a number parameter, the contract's item ID is shown in the status text
               // instead.
               number = boid.Id.ToString();
            }

            var updateText = this.GetUpdateJobText(new Nortavex.LocalizableMessage("StartedGenerationInvoiceForContract", "Started generation invoice for contract"), number);

            this.UpdateJob(updateText, -1, -1, -1, 0, JobNotificationIcon.ID.OK);
            // Generation covers only this contract and cannot be cancelled through the token.
            this.GetGenerator().Generate(new[] { boid }, CancellationToken.None);
            updateText = this.GetUpdateJobText(new LocalizableMessage("CompletedGenerationInvoiceForContract", "Completed generation invoice for contract"), number);
            this.UpdateJob(updateText, -1, -1, -1, 100, JobNotificationIcon.ID.OK);
         }
         catch (LocalizableException le)
         {
            this.UpdateJob(le.Message, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
         }
         catch (Exception e)
         {
            this.UpdateJob(e.Message, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
         }
      }

      /// <summary>
      /// Virtual so derived jobs can supply a different generator.
      /// </summary>
      protected virtual ContractInvoiceGenerator GetGenerator()
      {
         return new ContractInvoiceGenerator(this.Portal);
      }

      private string GetUpdateJobText(LocalizableMessage message, string number)
      {
         // Produces texts such as "Completed generation invoice for contract: 4711", with the
         // translated part first and then the number.
         return $"{LocalizableMessageTranslator.Translate(message, this.languageNumberLazy.Value)}: {number}";
      }
   }
}
