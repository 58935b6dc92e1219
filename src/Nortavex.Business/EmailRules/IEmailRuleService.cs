/*
 * E-mail rule handling: initialized either from an e-mail with its account id or from a rule. It
 * gives rule actions keyed by Guid and validates condition strings. It checks rules within a DB
 * script and validates a security assignment for an id with employee, team and project flags.
 */
namespace Nortavex.Business.EmailRules
{
   using System;
   using System.Collections.Generic;

   using OblaTec.BW2Browser.Database;

   using Nortavex.Business.CRM.Activity;

   public interface IEmailRuleService
   {
      void Init(Email email, long emailAccountId);

      void Init(EmailRule emailRule);

      IDictionary<Guid, EmailRuleAction> GetActions(Func<long> getCurrentProjectId);

      bool IsConditionValid(string condition);

      void CheckEmailRules(DBScript script);

      string AssignSecurityValidate(
         long id,

         bool hasEmployee,

         bool hasTeam,

         bool hasProject);
   }
}
