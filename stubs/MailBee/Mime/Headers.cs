// Stand-in for MailBee.NET (not served by any registry): the header list of a message, working on
// the headers of the MimeKit message underneath.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace MailBee.Mime
{
    public class HeaderCollection : IEnumerable
    {
        private readonly MailMessage owner;

        internal HeaderCollection(MailMessage owner)
        {
            this.owner = owner;
        }

        private MimeKit.HeaderList List => this.owner.Mime.Headers;

        /// <summary>The value of the first header of that name, or null.</summary>
        public string this[string name] => this.List[name];

        public bool Exists(string name) => this.List.Contains(name);

        public void Remove(string name) => this.List.RemoveAll(name);

        /// <summary>Adds a header; with <paramref name="replaceIfExists"/> headers of that name are replaced.</summary>
        public void Add(string name, string value, bool replaceIfExists)
        {
            value = value ?? string.Empty;
            var encoding = this.owner.HeaderEncoding;
            if (replaceIfExists)
            {
                if (encoding != null) this.List.Replace(name, encoding, value);
                else this.List.Replace(name, value);
            }
            else if (encoding != null) this.List.Add(name, encoding, value);
            else this.List.Add(name, value);
        }

        public IEnumerator GetEnumerator() => this.List.Select(h => new Header(h.Field, h.Value)).GetEnumerator();
    }

    public class Header
    {
        internal Header(string name, string value)
        {
            this.Name = name;
            this.Value = value;
        }

        public string Name { get; }

        /// <summary>The decoded, unfolded value.</summary>
        public string Value { get; }
    }
}
