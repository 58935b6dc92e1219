/*
 * Turns one full-text index definition, an XML document with a FullTextDefinition root, into an
 * immutable value that can be compared with another definition. Parse loads the XML and checks the
 * root element, version and type. It reads the single Id, turns each Command under the single
 * CreateSQL into a normalized SQL string with the language number filled in, and reads the
 * optional indexed view and table lists. Because the SQL and the object lists are normalized,
 * Equals can tell whether a stored definition and a new one would build the same indexes.
 */
namespace Nortavex.FullTextSearch
{
  using System;
  using System.Collections.Generic;
  using System.Globalization;
  using System.Linq;
  using System.Text.RegularExpressions;
  using System.Xml;

  public class FTIndexDefinition : IEquatable<FTIndexDefinition>
  {
    /// <summary>
    /// Token inside Command text that is replaced with the full-text language number passed to
    /// Parse.
    /// </summary>
    private const string LanguageIdPlaceHolder = "[{FTLANGUAGEID}]";

    public string Id { get; }

    /// <summary>
    /// Set only through the object initializer in Parse, after the constructor has run. It stays
    /// null when the two-argument Parse overload is used.
    /// </summary>
    public string Source { get; private set; }

    public IReadOnlyList<string> CreateIndexSql { get; }

    public IReadOnlyList<string> IndexedViews { get; }

    public IReadOnlyList<string> IndexedTables { get; }

    /// <summary>
    /// The XML exactly as passed to Parse. It does not take part in Equals or GetHashCode.
    /// </summary>
    public string DefinitionXml { get; }

    private FTIndexDefinition(
      string definitionXml,
      string id,
      IReadOnlyList<string> createIndexSql,
      IReadOnlyList<string> indexedViews,
      IReadOnlyList<string> indexedTables)
    {
      if (string.IsNullOrEmpty(definitionXml))
      {
        throw new ArgumentException(nameof (id));
      }
      if (string.IsNullOrEmpty(id))
      {
        throw new ArgumentException(nameof (id));
      }
      // A definition must yield at least one SQL command. An empty CreateSQL element reaches this
      // check and is rejected here, not in ParseCreateIndexCommands.
      if (!createIndexSql.Any<string>())
      {
        throw new ArgumentException("At least one create index sql is required");
      }
      // Either list may be empty, but not both. A definition must name at least one view or table
      // so that its indexes can be dropped later.
      if (!indexedViews.Any<string>() && !indexedTables.Any<string>())
      {
        throw new ArgumentException("At least one indexed view or table is required");
      }

      this.Id = id;
      this.CreateIndexSql = createIndexSql;
      this.IndexedViews = indexedViews;
      this.IndexedTables = indexedTables;
      this.DefinitionXml = definitionXml;
    }

    public override int GetHashCode()
    {
      // Hashing only the Id is consistent with Equals, because definitions that are equal always
      // share an Id.
      return this.Id?.GetHashCode() ?? 0;
    }

    public override bool Equals(object obj)
    {
      return this.Equals(obj as FTIndexDefinition);
    }

    public bool Equals(FTIndexDefinition other)
    {
      if (other == null)
      {
        return false;
      }

      // The lists are compared in order. This is reliable because ParseIndexedObjectList sorts the
      // object names and ParseCreateIndexCommands normalizes whitespace, so formatting changes in
      // the XML do not make two definitions differ. A change of language number does change the
      // SQL, so it does make them unequal.
      return this.Id == other.Id
          && this.IndexedViews.SequenceEqual(other.IndexedViews)
          && this.IndexedTables.SequenceEqual(other.IndexedTables)
          && this.CreateIndexSql.SequenceEqual(other.CreateIndexSql);
    }

    public static FTIndexDefinition Parse(string xml, int fullTextLanguage)
    {
      return Parse(xml, null, fullTextLanguage);
    }

    public static FTIndexDefinition Parse(string xml, string source, int fullTextLanguage)
    {
      // Null or empty XML gives null, not an exception. A caller comparing against a definition
      // that is stored empty therefore sees a mismatch.
      if (string.IsNullOrEmpty(xml))
      {
        return null;
      }

      var definitionDocument = new XmlDocument();
      try
      {
        definitionDocument.LoadXml(xml);
      }
      catch (Exception e)
      {
        // Any XML load error is rethrown as an ArgumentException that carries only the original
        // message.
        throw new ArgumentException("Cannot parse xml: " + e.Message);
      }
      XmlElement definitionElement = definitionDocument.DocumentElement;

      FTIndexDefinition.AssertDefinitionElementVersion(definitionElement);

      // GetElementsByTagName searches the whole document at any depth, so an Id nested anywhere
      // counts toward the single-element rule.
      var idElements = definitionElement.GetElementsByTagName("Id");
      if (idElements?.Count != 1)
      {
        throw new ArgumentException("FullTextDefinition should have a single Id element");
      }

      string id = idElements[0].InnerText;

      return new FTIndexDefinition(xml, id, ParseCreateIndexCommands(definitionDocument, fullTextLanguage), ParseIndexedObjectList(definitionDocument, "IndexedViews"), ParseIndexedObjectList(definitionDocument, "IndexedTables")) { Source = source };
    }

    private static IReadOnlyList<string> ParseCreateIndexCommands(XmlDocument document, int fullTextLanguage)
    {
      var createSqlElements = document.GetElementsByTagName("CreateSQL");
      if (createSqlElements?.Count != 1)
      {
        throw new ArgumentException("FullTextDefinition should have a single CreateSQL element");
      }

      var result = new List<string>();

      // With the default whitespace handling of XmlDocument, only element, text and comment nodes
      // remain. Any child that is not a Command element throws, and that includes an XML comment.
      foreach (XmlNode commandNode in createSqlElements[0].ChildNodes)
      {
        if (!string.Equals(commandNode.Name, "command", StringComparison.InvariantCultureIgnoreCase))
        {
          throw new ArgumentException("Expecting element <Command>, actual " + commandNode.Name);
        }
        string commandSql = commandNode.InnerText;
        if (string.IsNullOrEmpty(commandSql))
        {
          throw new ArgumentException("Command element cannot be empty");
        }

        // Example: "CREATE  FULLTEXT\n INDEX ON t ( a , b ) LANGUAGE [{FTLANGUAGEID}]" with
        // language 1031 becomes "CREATE FULLTEXT INDEX ON t ( a, b ) LANGUAGE 1031". Whitespace
        // runs collapse first, so the " , " replacement then matches.
        commandSql = Regex.Replace(commandSql, @"\s+", " ");
        commandSql = commandSql.Replace(" , ", ", ").Replace(LanguageIdPlaceHolder, fullTextLanguage.ToString()).Trim();

        result.Add(commandSql);
      }

      return result;
    }

    private static IReadOnlyList<string> ParseIndexedObjectList(XmlDocument document, string elementName)
    {
      var indexedViewsElements = document.GetElementsByTagName(elementName);
      if (indexedViewsElements != null && indexedViewsElements.Count == 0)
      {
        return Array.Empty<string>();
      }

      if (indexedViewsElements != null && indexedViewsElements.Count > 1)
      {
        throw new ArgumentException($"At most one {elementName} element is allowed");
      }

      // Names may be separated by commas or semicolons. Blank entries are dropped and the rest are
      // sorted, so " b; a,,c " becomes [a, b, c].
      return indexedViewsElements[0].InnerText.Split(',', ';')
        .Select(x => x.Trim())
        .Where(x => !string.IsNullOrEmpty(x))
        .OrderBy(x => x) // just to be sure that list is always consistent
        .ToArray();
    }

    private static void AssertDefinitionElementVersion(XmlElement definitionElement)
    {
      if (!string.Equals(definitionElement?.Name, "FullTextDefinition", StringComparison.InvariantCultureIgnoreCase))
      {
        throw new ArgumentException("Expecting root element FullTextDefinition, actual " + definitionElement?.Name);
      }

      var codeVersionAttribute = definitionElement.Attributes.GetNamedItem("CodeVersion")?.InnerText;

      // CodeVersion is parsed with the invariant culture, so "3.5" passes and "2.9" fails. A
      // missing or non-numeric attribute also fails.
      if (!float.TryParse(codeVersionAttribute, NumberStyles.Float, CultureInfo.InvariantCulture, out float codeVersion) || codeVersion < 3)
      {
        throw new ArgumentException(
          "FullTextDefinition has wrong version. Expecting >= 3.0, actual " + codeVersionAttribute);
      }

      var definitionTypeAttribute = definitionElement.Attributes.GetNamedItem("type")?.InnerText;

      // The only accepted type is "low", in any letter case. A missing type attribute throws.
      if (!string.Equals(definitionTypeAttribute, "low", StringComparison.InvariantCultureIgnoreCase))
      {
        throw new ArgumentException("FullTextDefinition has wrong type. Expecting [low], actual " + definitionTypeAttribute);
      }
    }
  }
}
