/*
 * Generates an SMS activity. It reuses the base two-pass creation, adds the recipient list from
 * the state, and builds the remarks from the template text with placeholders and a salutation
 * replaced. When saving into a script, the template decides whether the SMS is sent immediately or
 * only saved, and relations are added in both cases.
 */
using System;
using System.Linq;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser.Database;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Activities.Generation.Common;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;

using SmsTemplate = Nortavex.Business.Activities.Generation.Templates.SmsTemplate;
namespace Nortavex.Business.Activities.Generation.Generators
{
    /// <summary>
    /// Provides the logic to generate a sms given a template and additional information about the generation context.
    /// </summary>
    public class GenerateSms : GenerateActivity<SmsGenerationState, Sms, SmsTemplate>
    {
        public override GenerationResult CreateActivity(SmsGenerationState generationState, SmsTemplate template, DBScript dbs)
        {
            Sms sms = this.CreateActivity(generationState, template);

            // SendImmediately chooses between SendSms, which receives the script, and saving with
            // the extra true argument; relations follow either way and reference the item through
            // its unique id.
            if (template.SendImmediately)
            {
                sms.SendSms(dbs);
            }
            else
            {
                sms.SaveAndCloseToDBScript(dbs, true);
            }

            this.AddRelations(template, sms, dbs);

            return new GenerationResult(sms.GUID);
        }

        public override Sms CreateActivity(SmsGenerationState generationState, SmsTemplate template)
        {
            return base.CreateActivity(generationState, template);
        }

        protected override void SetActivityProperties(Sms bi, SmsGenerationState generationState, SmsTemplate template)
        {
            base.SetActivityProperties(bi, generationState, template);

            // Recipients are joined with semicolons, e.g. ["a", "b"] becomes "a;b"; a null or
            // empty list leaves Activity_To untouched.
            if (generationState.SmsTo != null && generationState.SmsTo.Any())
            {
                bi.Properties["Activity_To"].Value = string.Join(";", generationState.SmsTo);
            }
        }

        protected override void SetActivityProperties(Sms bi, SmsGenerationState generationState, SmsTemplate template, IPlaceholderService placeholderService)
        {
            base.SetActivityProperties(bi, generationState, template, placeholderService);

            // Only template.Text is resolved here; this generator writes no subject.
            this.SetRemarksForSms(template, bi, generationState, placeholderService.ReplaceAsString(template.Text));
        }

        /// <summary>
        /// Sets the remarks for sms.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="biSms">The sms item.</param>
        /// <param name="generationState">The generation state.</param>
        /// <param name="text">The remarks.</param>
        /// <exception cref="System.ArgumentException">No valid language ID found or empty string</exception>
        private void SetRemarksForSms(SmsTemplate template, Sms biSms, SmsGenerationState generationState, string text)
        {
            // The salutation placeholder comes from a registry setting. When it is empty the
            // resolved text is kept as it is; otherwise every occurrence is replaced by the e-mail
            // salutation for the state's account and contact in the template language.
            string salutationVariable = Nortavex.Business.Constants.Activities.Registry.SalutationPlaceholder.Value;
            if (!string.IsNullOrEmpty(salutationVariable))
            {
                string salutation = biSms.GetLetterSalutation(generationState.AccountId, generationState.AccountContactId, true, Nortavex.Business.Common.SalutationType.Email, template.LanguageID);

                text = text.Replace(salutationVariable, salutation);
            }

            biSms.Properties["Activity_Remarks"].Value = text;
        }
    }
}
