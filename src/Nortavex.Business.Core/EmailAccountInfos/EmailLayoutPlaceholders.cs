/*
 * A process-wide registry of layout placeholders, created once through a Lazy singleton. It holds
 * three built-ins: signature and original content use a single space as output text and keep
 * source formatting, while salutation matches destination formatting and takes its output text
 * from a registry constant. It also holds any custom placeholders added at run time.
 * AllPlaceholders yields the built-ins first and then the custom ones, and
 * ReplacePlaceholdersWithAnchors walks it to build anchor areas.
 */
using System;
using System.Collections.Generic;
using Nortavex.Controls;

namespace Nortavex.Business.EmailAccountInfos
{
    public class EmailLayoutPlaceholders
    {
        // Thread Safe C# Singleton Lazy<> Initialization.
        private static readonly Lazy<EmailLayoutPlaceholders> instance = new Lazy<EmailLayoutPlaceholders>(() => new EmailLayoutPlaceholders());
        private readonly Dictionary<string, EmailLayoutPlaceholder> CustomPlaceholders = new Dictionary<string, EmailLayoutPlaceholder>();
        private readonly Lazy<EmailLayoutPlaceholder> LazySalutation;

        private EmailLayoutPlaceholders()
        {
            // The salutation is built on the first read of Salutation, so the registry constant is
            // read at that moment rather than when the singleton is created.
            this.LazySalutation = new Lazy<EmailLayoutPlaceholder>(() => new EmailLayoutPlaceholder("<salutation>",
                Constants.Activities.Registry.SalutationPlaceholder.Value, FormattedTextConverter.FormattingOptions.MatchDestinationFormatting, "salutation"));

            this.Signature = new EmailLayoutPlaceholder("<signature>", " ", FormattedTextConverter.FormattingOptions.KeepSourceFormatting, "signature");
            this.OriginalContent = new EmailLayoutPlaceholder("<original content>", " ", FormattedTextConverter.FormattingOptions.KeepSourceFormatting, "originalcontent");
        }

        public static EmailLayoutPlaceholders Instance
        {
            get { return instance.Value; }
        }

        public EmailLayoutPlaceholder Salutation
        {
            get { return LazySalutation.Value; }
        }

        public EmailLayoutPlaceholder Signature { get; private set; }
        public EmailLayoutPlaceholder OriginalContent { get; private set; }

        public IEnumerable<EmailLayoutPlaceholder> AllPlaceholders
        {
            get
            {
                yield return Salutation;
                yield return Signature;
                yield return OriginalContent;
                // Custom placeholders follow in the dictionary's enumeration order. Adding one
                // while this sequence is being enumerated makes the Dictionary throw
                // InvalidOperationException.
                foreach (var customPlaceholder in CustomPlaceholders.Values)
                {
                    yield return customPlaceholder;
                }
            }
        }

        public void AddPlaceholder(string name, EmailLayoutPlaceholder placeholder)
        {
            // Dictionary.Add throws ArgumentException for a name already present, so a placeholder
            // cannot be replaced by adding it again.
            CustomPlaceholders.Add(name, placeholder);
        }

        public EmailLayoutPlaceholder GetPlaceholder(string name)
        {
            // Only custom placeholders are looked up. The built-ins are not found by name, and an
            // unknown name gives null.
            if (CustomPlaceholders.ContainsKey(name))
            {
                return CustomPlaceholders[name];
            }

            return null;
        }
    }
}
