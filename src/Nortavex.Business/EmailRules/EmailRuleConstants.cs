/*
 * Collects the fixed identifiers for email rules: the rule business object guid, one nested class
 * per rule action, and the property names of the rule record. Each action class holds a display
 * name, a browse guid and a Guid id. Ids are static readonly because a Guid cannot be a constant,
 * while names and browse guids stay compile-time strings.
 */
using System;

namespace Nortavex.Business.EmailRules
{
    public static class EmailRuleConstants
    {
        /// <summary>
        /// Kept as a string so it can be a const.
        /// </summary>
        public const string EmailRuleBusinessObjectGuid = "9eac4455-f96a-48c4-af97-ec2f0db4cb7f";

        /// <summary>
        /// Each nested class groups one action's values; ids must stay distinct across actions.
        /// </summary>
        public static class Action
        {
            public static class AssignProject
            {
                public const string Name = "Assign the project";
                public const string BrowseGuid = "37fb636f-8d25-44f6-ac07-ca80c335963e";
                /// <summary>
                /// Built once during type initialization; compare it as a Guid, not by its string
                /// form.
                /// </summary>
                public static readonly Guid Id = new Guid("9c83aa16-3afe-425f-b04e-d3c4ceb64838");
            }
            public static class AssignProjectWorkPackage
            {
                public const string Name = "Assign the project work package";
                public const string BrowseGuid = "41b15e4b-6c18-4ff3-a376-4d335ce94839";
                public static readonly Guid Id = new Guid("bccadd46-020a-4e05-be46-186d479bdf07");
            }
            public static class AssignEmployee
            {
                public const string Name = "Assign the employee";
                public const string BrowseGuid = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e";
                public static readonly Guid Id = new Guid("84f293b7-1973-4f64-b33d-0c452dadb950");
            }
            public static class AssignTeam
            {
                public const string Name = "Assign the team";
                public const string BrowseGuid = "c9ad4121-91b8-482e-b48c-4254d3ec7ed7";
                public static readonly Guid Id = new Guid("f71ac9e4-9f37-493b-82af-4ea26882a5bb");
            }
            public static class AssignGlobalTags
            {
                public const string Name = "Assign the global identifiers";
                public const string BrowseGuid = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b";
                public static readonly Guid Id = new Guid("fb43c99b-d945-4c2c-971f-526b2779fed4");
            }
            public static class AssignPersonalTags
            {
                public const string Name = "Assign the my identifiers";
                public const string BrowseGuid = "9c8da30c-6cad-4b2c-af39-4ebfebd93a70";
                public static readonly Guid Id = new Guid("d75e2dfb-83b7-40ec-bc25-8ea322e10e5b");
            }
            public static class AssignPriority
            {
                public const string Name = "Assign the priority";
                public const string BrowseGuid = "1a0c591f-1cdf-4543-a4d4-601d26dadc36";
                public static readonly Guid Id = new Guid("21f7b9c0-0b0d-4cbb-a443-1da364cff212");
            }
            public static class AssignFlag
            {
                public const string Name = "Assign the flag";
                public const string BrowseGuid = "9b69d85e-2c93-4d7c-896b-155cb3eeb9a8";
                public static readonly Guid Id = new Guid("1543c499-8a3a-4d8d-b062-3e3533c0ab07");
            }
            public static class AssignSecurity
            {
                public const string Name = "Assign the security";
                public const string BrowseGuid = "5197d365-75b9-4d73-bae6-f6da5dfcd6c5";
                public static readonly Guid Id = new Guid("a9884267-801a-4df5-b4f6-c12ef1d03725");
            }
            public static class AutoReplyFromTemplate
            {
                public const string Name = "Auto reply from template";
                public const string BrowseGuid = "a5ddf23b-0c77-4f47-8f76-d7e7ffc807e9";
                public static readonly Guid Id = new Guid("a8824267-801a-4df5-b4f6-c12ef1d02354");
            }
            /// <summary>
            /// Unlike every other action here, this one has no BrowseGuid, so code that reads
            /// BrowseGuid for each action cannot include it.
            /// </summary>
            public static class AutoReplyWithTextAndSubject
            {
                public const string Name = "Auto reply with subject and text";
                public static readonly Guid Id = new Guid("57734bd3-234e-4fc8-81b4-812924166e73");
            }
        }

        /// <summary>
        /// Property names of the email rule record, in the same Object_Field form as the keys
        /// passed to Properties elsewhere in this code.
        /// </summary>
        public static class PropertyName
        {
            /// <summary>
            /// Key property of a rule record.
            /// </summary>
            public const string Id = "EmailRule_ID";
            public const string ConditionValue = "EmailRule_Condition";
            public const string Actions = "EmailRule_Actions";
            public const string Name = "EmailRule_Name";
            /// <summary>
            /// Links a rule to an email account by that account's id.
            /// </summary>
            public const string EmailAccountId = "EmailRule_EmailAccount_ID";
            public const string OrderBy = "EmailRule_OrderBy";
        }
    }
}
