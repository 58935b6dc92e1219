// Stand-in for MailBee.NET (not served by any registry): HTML clean-up with rule sets, handing
// the parsing and writing on to MimeKit's HtmlToHtml.
using System;
using System.Collections.Generic;
using MimeKit.Text;

namespace MailBee.Html
{
    public class Processor
    {
        public Element Dom { get; } = new Element();
    }

    /// <summary>The document the processor works on.</summary>
    public class Element
    {
        public string OuterHtml { get; set; }

        /// <summary>The document with the elements and attributes the rule sets remove taken out.</summary>
        public string ProcessToString(RuleSet rules, RuleSet extraRules)
        {
            var converter = new HtmlToHtml
            {
                FilterHtml = true,
                HtmlTagCallback = (context, writer) =>
                {
                    if (rules.RemovesElement(context.TagName) || (extraRules?.RemovesElement(context.TagName) ?? false))
                    {
                        context.DeleteTag = true;
                        context.DeleteEndTag = true;
                        context.SuppressInnerContent = true;
                        return;
                    }
                    if (context.IsEndTag)
                    {
                        context.WriteTag(writer, false);
                        return;
                    }
                    context.WriteTag(writer, false);
                    foreach (var attribute in context.Attributes)
                    {
                        if (!rules.RemovesAttribute(attribute) && !(extraRules?.RemovesAttribute(attribute) ?? false))
                            writer.WriteAttribute(attribute);
                    }
                }
            };
            return converter.Convert(this.OuterHtml ?? string.Empty);
        }
    }

    public class RuleSet
    {
        private readonly HashSet<string> removedElements = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private bool removeScripting;

        /// <summary>Rules that take out scripts, active content, forms, frames, event handler
        /// attributes and script URLs.</summary>
        public static RuleSet GetSafeHtmlRules()
        {
            var rules = new RuleSet { removeScripting = true };
            foreach (var name in new[] { "script", "noscript", "object", "embed", "applet", "iframe", "frame", "frameset", "form", "input", "button", "select", "textarea", "meta", "link", "base" })
                rules.removedElements.Add(name);
            return rules;
        }

        internal bool RemovesElement(string name) => this.removedElements.Contains(name);

        internal bool RemovesAttribute(HtmlAttribute attribute)
        {
            if (!this.removeScripting) return false;
            if (attribute.Name.StartsWith("on", StringComparison.OrdinalIgnoreCase)) return true;
            var value = (attribute.Value ?? string.Empty).Trim();
            return value.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase)
                || value.StartsWith("vbscript:", StringComparison.OrdinalIgnoreCase)
                || (attribute.Id == HtmlAttributeId.Style && value.IndexOf("expression(", StringComparison.OrdinalIgnoreCase) >= 0);
        }
    }
}
