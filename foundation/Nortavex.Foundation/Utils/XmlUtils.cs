using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;

namespace Nortavex.Utils
{
    /// <summary>
    /// XML text helpers.
    /// </summary>
    public static class XmlUtils
    {
        /// <summary>
        /// The text as a UTF-8 stream positioned at its start.
        /// </summary>
        public static Stream GenerateStreamFromUtf8String(string text)
        {
            return new MemoryStream(Encoding.UTF8.GetBytes(text ?? string.Empty));
        }

        /// <summary>
        /// Moves the root element and every element in the root's namespace into the given
        /// namespace, and returns the document as text. Elements of other namespaces stay as
        /// they are.
        /// </summary>
        public static string PatchNamespace(string xml, string targetNamespace)
        {
            var document = XDocument.Parse(xml);
            XNamespace oldNamespace = document.Root.Name.Namespace;
            XNamespace newNamespace = targetNamespace;
            if (oldNamespace == newNamespace)
            {
                return xml;
            }

            foreach (var element in document.Root.DescendantsAndSelf().Where(x => x.Name.Namespace == oldNamespace))
            {
                element.Name = newNamespace + element.Name.LocalName;
            }
            foreach (var attribute in document.Root.Attributes().Where(x => x.IsNamespaceDeclaration && x.Value == oldNamespace.NamespaceName).ToList())
            {
                attribute.Value = newNamespace.NamespaceName;
            }
            return document.ToString(SaveOptions.DisableFormatting);
        }
    }
}
