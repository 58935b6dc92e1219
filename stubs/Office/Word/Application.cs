// Stand-in for Microsoft Word automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace OfficeStandIn.Word
{
    /// <summary>
    /// "Word.Application": an invisible Word whose documents are plain text in memory.
    /// </summary>
    [ComVisible(true)]
    [ProgId("Word.Application")]
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    public class Application
    {
        public Application() => Documents = new Documents(this);

        public bool Visible { get; set; }
        public object WindowState { get; set; }
        public bool ScreenUpdating { get; set; } = true;
        public Documents Documents { get; }
        public Document ActiveDocument => Documents.Count > 0 ? Documents[Documents.Count] : null;

        public void Activate() { }

        /// <summary>Ends Word: the documents are closed without saving.</summary>
        public void Quit(object saveChanges = null, object originalFormat = null, object routeDocument = null) => Documents.Clear();
    }

    [ComVisible(true)]
    public class Documents : IEnumerable
    {
        private readonly Application app;
        private readonly List<Document> docs = new List<Document>();

        internal Documents(Application app) => this.app = app;

        public int Count => docs.Count;
        public Document this[int index] => docs[index - 1];

        /// <summary>A new document; a template file's text is copied into it.</summary>
        public Document Add(object template = null, object newTemplate = null, object documentType = null, object visible = null)
        {
            var doc = new Document(app, this);
            if (template is string path && File.Exists(path)) doc.Content.Text = File.ReadAllText(path);
            docs.Add(doc);
            return doc;
        }

        public Document Open(object fileName, object confirmConversions = null, object readOnly = null, object addToRecentFiles = null)
        {
            var path = (string)fileName;
            if (!File.Exists(path)) throw new COMException("'" + path + "' could not be found.");
            var doc = new Document(app, this) { FullName = Path.GetFullPath(path) };
            doc.Content.Text = File.ReadAllText(path);
            docs.Add(doc);
            return doc;
        }

        internal void Remove(Document d) => docs.Remove(d);
        internal void Clear() => docs.Clear();
        public IEnumerator GetEnumerator() => docs.GetEnumerator();
    }

    [ComVisible(true)]
    public class Document
    {
        private readonly Documents owner;

        internal Document(Application app, Documents owner)
        {
            Application = app;
            this.owner = owner;
            Content = new Range();
        }

        public Application Application { get; }
        public Range Content { get; }
        public string FullName { get; internal set; } = "";
        public bool Saved { get; set; } = true;

        /// <summary>
        /// The text from start to end (character positions); the whole text without arguments.
        /// </summary>
        public Range Range(object start = null, object end = null)
        {
            if (start == null || start is System.Reflection.Missing) return Content;
            var text = Content.Text ?? "";
            int a = System.Math.Max(0, System.Math.Min(text.Length, System.Convert.ToInt32(start)));
            int b = end == null || end is System.Reflection.Missing ? text.Length : System.Math.Max(a, System.Math.Min(text.Length, System.Convert.ToInt32(end)));
            return new Range { Text = text.Substring(a, b - a) };
        }

        /// <summary>The words; First is the whole text, so inserting before it inserts at the start.</summary>
        public Words Words => new Words(Content);

        /// <summary>The characters, counting the closing paragraph mark Word keeps.</summary>
        public Characters Characters => new Characters((Content.Text ?? "").Length + 1);

        /// <summary>There is no spelling check: the text is left as it is.</summary>
        public void CheckSpelling(object a1 = null, object a2 = null, object a3 = null, object a4 = null, object a5 = null, object a6 = null,
            object a7 = null, object a8 = null, object a9 = null, object a10 = null, object a11 = null, object a12 = null) { }

        public void SaveAs(object fileName, object fileFormat = null)
        {
            File.WriteAllText((string)fileName, Content.Text ?? "");
            FullName = Path.GetFullPath((string)fileName);
            Saved = true;
        }

        public void Close(object saveChanges = null, object originalFormat = null, object routeDocument = null) => owner.Remove(this);
        public void Activate() { }

        /// <summary>Printing is not available; the call does nothing.</summary>
        public void PrintOut(object a1 = null, object a2 = null, object a3 = null, object a4 = null, object a5 = null, object a6 = null, object a7 = null, object a8 = null, object a9 = null, object a10 = null, object a11 = null, object a12 = null, object a13 = null, object a14 = null, object a15 = null, object a16 = null, object a17 = null, object a18 = null) { }
    }

    [ComVisible(true)]
    public class Words
    {
        internal Words(Range content) => First = content;
        public Range First { get; }
    }

    [ComVisible(true)]
    public class Characters
    {
        internal Characters(int count) => Count = count;
        public int Count { get; }
    }

    [ComVisible(true)]
    public class Range
    {
        public string Text { get; set; } = "";
        public object LanguageID { get; set; }
        public void InsertAfter(string text) => Text += text;
        public void InsertBefore(string text) => Text = text + Text;
    }
}
