// Stand-in for the vCard library named by 029's VisitCardConverter (namespace vCards, not served by
// any registry): only the members the converter calls. Reads vCard 2.1/3.0 text (folded lines,
// group prefixes, TYPE parameters in both forms, escapes) and writes vCard 3.0.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace vCards
{
    /// <summary>
    /// Reading a card runs each unfolded line through a split at its first colon outside double
    /// quotes, drops any group prefix before a dot from the property name, gathers type names from
    /// the parameters and fills the matching fields until the first END line, skipping properties
    /// the switch does not name. Type names become the flag enums by case-insensitive name, with
    /// CELL taken as Cellular, and names that match no member add nothing. The writer escapes text
    /// with the card's Escape, writes composite flags such as WorkFax as their single flags, folds
    /// lines after 75 characters, and does not use its charset argument.
    /// </summary>
    [Flags]
    public enum vCardPhoneTypes
    {
        Default = 0, Cellular = 1, Fax = 2, Home = 4, Pager = 8, Voice = 16, Work = 32,
        HomeFax = Home | Fax, WorkFax = Work | Fax
    }

    [Flags]
    public enum vCardDeliveryAddressTypes { Default = 0, Home = 1, Work = 2 }

    [Flags]
    public enum vCardWebsiteTypes { Default = 0, Home = 1, Work = 2 }

    public class vCardPhone
    {
        public vCardPhone(string fullNumber, vCardPhoneTypes phoneType) { FullNumber = fullNumber; PhoneType = phoneType; }
        public string FullNumber { get; set; }
        public vCardPhoneTypes PhoneType { get; set; }
    }

    public class vCardEmailAddress
    {
        public vCardEmailAddress(string address) { Address = address; }
        public string Address { get; set; }
        public bool IsPreferred { get; set; }
    }

    public class vCardWebsite
    {
        public vCardWebsite(string url, vCardWebsiteTypes websiteType) { Url = url; WebsiteType = websiteType; }
        public string Url { get; set; }
        public vCardWebsiteTypes WebsiteType { get; set; }
    }

    public class vCardNote
    {
        public vCardNote(string text) { Text = text; }
        public string Text { get; set; }
    }

    public class vCardDeliveryAddress
    {
        public vCardDeliveryAddressTypes AddressType { get; set; }
        public string Street { get; set; }
        public string City { get; set; }
        public string Region { get; set; }
        public string PostalCode { get; set; }
        public string Country { get; set; }
    }

    public class vCardPhoneCollection : List<vCardPhone> { }
    public class vCardEmailAddressCollection : List<vCardEmailAddress> { }
    public class vCardWebsiteCollection : List<vCardWebsite> { }
    public class vCardNoteCollection : List<vCardNote> { }
    public class vCardDeliveryAddressCollection : List<vCardDeliveryAddress> { }

    public class vCard
    {
        public string GivenName { get; set; }
        public string FamilyName { get; set; }
        public string AdditionalNames { get; set; }
        public string NamePrefix { get; set; }
        public string NameSuffix { get; set; }
        public string Organization { get; set; }
        public string Department { get; set; }
        public string Title { get; set; }
        public DateTime? BirthDate { get; set; }
        public List<string> Nicknames { get; } = new List<string>();
        public vCardNoteCollection Notes { get; } = new vCardNoteCollection();
        public vCardPhoneCollection Phones { get; } = new vCardPhoneCollection();
        public vCardEmailAddressCollection EmailAddresses { get; } = new vCardEmailAddressCollection();
        public vCardWebsiteCollection Websites { get; } = new vCardWebsiteCollection();
        public vCardDeliveryAddressCollection DeliveryAddresses { get; } = new vCardDeliveryAddressCollection();

        public vCard() { }

        /// <summary>Reads the first vCard of the text.</summary>
        public vCard(TextReader reader)
        {
            foreach (string line in Unfold(reader))
            {
                int colon = IndexOfUnquoted(line, ':');
                if (colon < 0)
                {
                    continue;
                }
                string[] head = line.Substring(0, colon).Split(';');
                string name = head[0].Substring(head[0].IndexOf('.') + 1).ToUpperInvariant();
                string value = line.Substring(colon + 1);
                var types = new HashSet<string>(head.Skip(1).SelectMany(ParamTypes), StringComparer.OrdinalIgnoreCase);

                if (name == "END")
                {
                    break;
                }
                string[] parts = SplitValue(value, ';');
                switch (name)
                {
                    case "N":
                        FamilyName = Part(parts, 0); GivenName = Part(parts, 1); AdditionalNames = Part(parts, 2);
                        NamePrefix = Part(parts, 3); NameSuffix = Part(parts, 4);
                        break;
                    case "ORG":
                        Organization = Part(parts, 0); Department = Part(parts, 1);
                        break;
                    case "TITLE":
                        Title = Unescape(value);
                        break;
                    case "NICKNAME":
                        Nicknames.AddRange(SplitValue(value, ','));
                        break;
                    case "NOTE":
                        Notes.Add(new vCardNote(Unescape(value)));
                        break;
                    case "BDAY":
                        DateTime date;
                        if (DateTime.TryParseExact(value.Length >= 10 ? value.Substring(0, 10) : value, new[] { "yyyy-MM-dd", "yyyyMMdd" },
                            CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                        {
                            BirthDate = date;
                        }
                        break;
                    case "TEL":
                        Phones.Add(new vCardPhone(Unescape(value), ToFlags<vCardPhoneTypes>(types)));
                        break;
                    case "EMAIL":
                        EmailAddresses.Add(new vCardEmailAddress(Unescape(value)) { IsPreferred = types.Contains("PREF") });
                        break;
                    case "URL":
                        Websites.Add(new vCardWebsite(Unescape(value), ToFlags<vCardWebsiteTypes>(types)));
                        break;
                    case "ADR":
                        DeliveryAddresses.Add(new vCardDeliveryAddress
                        {
                            AddressType = ToFlags<vCardDeliveryAddressTypes>(types),
                            Street = Part(parts, 2), City = Part(parts, 3), Region = Part(parts, 4),
                            PostalCode = Part(parts, 5), Country = Part(parts, 6)
                        });
                        break;
                }
            }
        }

        private static IEnumerable<string> Unfold(TextReader reader)
        {
            string current = null;
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                if (current != null && line.Length > 0 && (line[0] == ' ' || line[0] == '\t'))
                {
                    current += line.Substring(1);
                    continue;
                }
                if (current != null)
                {
                    yield return current;
                }
                current = line;
            }
            if (current != null)
            {
                yield return current;
            }
        }

        // "TYPE=work,voice" (3.0) and bare "WORK" (2.1) both give type names.
        private static IEnumerable<string> ParamTypes(string param)
        {
            int eq = param.IndexOf('=');
            if (eq < 0)
            {
                return new[] { param };
            }
            string name = param.Substring(0, eq);
            string value = param.Substring(eq + 1).Trim('"');
            if (name.Equals("PREF", StringComparison.OrdinalIgnoreCase))
            {
                return new[] { "PREF" };
            }
            return name.Equals("TYPE", StringComparison.OrdinalIgnoreCase) ? value.Split(',') : new string[0];
        }

        private static T ToFlags<T>(HashSet<string> types) where T : struct
        {
            int flags = 0;
            foreach (string type in types)
            {
                T member;
                string name = type.Equals("CELL", StringComparison.OrdinalIgnoreCase) ? "Cellular" : type;
                if (name.Length > 0 && Enum.TryParse(name, true, out member))
                {
                    flags |= Convert.ToInt32(member);
                }
            }
            return (T)Enum.ToObject(typeof(T), flags);
        }

        private static int IndexOfUnquoted(string s, char c)
        {
            bool quoted = false;
            for (int i = 0; i < s.Length; i++)
            {
                if (s[i] == '"') quoted = !quoted;
                else if (s[i] == c && !quoted) return i;
            }
            return -1;
        }

        private static string[] SplitValue(string value, char separator)
        {
            var parts = new List<string>();
            var sb = new StringBuilder();
            for (int i = 0; i < value.Length; i++)
            {
                if (value[i] == '\\' && i + 1 < value.Length)
                {
                    sb.Append(value[i]).Append(value[++i]);
                }
                else if (value[i] == separator)
                {
                    parts.Add(Unescape(sb.ToString()));
                    sb.Clear();
                }
                else
                {
                    sb.Append(value[i]);
                }
            }
            parts.Add(Unescape(sb.ToString()));
            return parts.ToArray();
        }

        private static string Part(string[] parts, int index)
        {
            return index < parts.Length ? parts[index] : string.Empty;
        }

        internal static string Unescape(string s)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < s.Length; i++)
            {
                if (s[i] == '\\' && i + 1 < s.Length)
                {
                    char n = s[++i];
                    sb.Append(n == 'n' || n == 'N' ? '\n' : n);
                }
                else
                {
                    sb.Append(s[i]);
                }
            }
            return sb.ToString();
        }

        internal static string Escape(string s)
        {
            return (s ?? string.Empty).Replace("\\", "\\\\").Replace(";", "\\;").Replace(",", "\\,")
                .Replace("\r\n", "\\n").Replace("\n", "\\n");
        }
    }

    /// <summary>Writes a vCard as vCard 3.0 text.</summary>
    public class vCardStandardWriter
    {
        public string ProductId { get; set; }

        /// <summary>
        /// vCard 3.0 takes its character set from the MIME type (e.g. "text/vcard; charset=utf-8")
        /// and the writer's encoding, so charset only names what the caller chose there.
        /// </summary>
        public void Write(vCard card, TextWriter output, string charset)
        {
            var e = (Func<string, string>)vCard.Escape;
            Line(output, "BEGIN:VCARD");
            Line(output, "VERSION:3.0");
            if (!string.IsNullOrEmpty(ProductId)) Line(output, "PRODID:" + e(ProductId));
            Line(output, "N:" + string.Join(";", new[] { card.FamilyName, card.GivenName, card.AdditionalNames, card.NamePrefix, card.NameSuffix }.Select(e)));
            Line(output, "FN:" + e(string.Join(" ", new[] { card.GivenName, card.FamilyName }.Where(s => !string.IsNullOrEmpty(s)))));
            if (!string.IsNullOrEmpty(card.Organization) || !string.IsNullOrEmpty(card.Department))
                Line(output, "ORG:" + e(card.Organization) + ";" + e(card.Department));
            if (!string.IsNullOrEmpty(card.Title)) Line(output, "TITLE:" + e(card.Title));
            if (card.Nicknames.Count > 0) Line(output, "NICKNAME:" + string.Join(",", card.Nicknames.Select(e)));
            if (card.BirthDate.HasValue) Line(output, "BDAY:" + card.BirthDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
            foreach (var a in card.DeliveryAddresses)
                Line(output, "ADR" + Types(a.AddressType) + ":;;" + string.Join(";", new[] { a.Street, a.City, a.Region, a.PostalCode, a.Country }.Select(e)));
            foreach (var p in card.Phones)
                Line(output, "TEL" + Types(p.PhoneType).Replace("CELLULAR", "CELL") + ":" + e(p.FullNumber));
            foreach (var m in card.EmailAddresses)
                Line(output, "EMAIL;TYPE=INTERNET" + (m.IsPreferred ? ",PREF" : "") + ":" + e(m.Address));
            foreach (var w in card.Websites)
                Line(output, "URL" + Types(w.WebsiteType) + ":" + w.Url);
            foreach (var n in card.Notes)
                Line(output, "NOTE:" + e(n.Text));
            Line(output, "END:VCARD");
        }

        // Composite members (WorkFax, HomeFax) are written as their single flags.
        private static string Types(Enum flags)
        {
            var names = Enum.GetValues(flags.GetType()).Cast<Enum>()
                .Where(f => IsSingleFlag(Convert.ToInt32(f)) && flags.HasFlag(f))
                .Select(f => f.ToString().ToUpperInvariant()).ToArray();
            return names.Length == 0 ? "" : ";TYPE=" + string.Join(",", names);
        }

        private static bool IsSingleFlag(int v) { return v != 0 && (v & (v - 1)) == 0; }

        // Lines longer than 75 characters are folded (CRLF and a space), as vCard requires.
        private static void Line(TextWriter output, string line)
        {
            output.Write(line.Substring(0, Math.Min(75, line.Length)));
            for (int i = 75; i < line.Length; i += 74)
            {
                output.Write("\r\n " + line.Substring(i, Math.Min(74, line.Length - i)));
            }
            output.Write("\r\n");
        }
    }
}
