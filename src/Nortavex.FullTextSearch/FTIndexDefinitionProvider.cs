/*
 * Loads full-text index definitions that are embedded as XML manifest resources in this assembly.
 * Each resource is parsed through FTIndexDefinition.Parse using the portal's current full-text
 * language number. Invalid resources are logged and skipped. The results can be returned as a
 * dictionary keyed by Id, or looked up by a single id through a shortcut on resource names.
 */
namespace Nortavex.FullTextSearch
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.IO;
  using System.Linq;

  using OblaTec.BW2Browser;

  public class FTIndexDefinitionProvider : IFTIndexDefinitionProvider
  {
    /// <summary>
    /// Shares the trace source name "Portal.FTSearch" with MsSqlFTIndex, so both write to the same
    /// configured listeners.
    /// </summary>
    public static TraceSource ts = new TraceSource("Portal.FTSearch");

    protected readonly Portal portal;

    public FTIndexDefinitionProvider(Portal portal)
    {
      this.portal = portal;
    }

    public IDictionary<string, FTIndexDefinition> GetFullTextIndexDefinitions()
    {
      // Every resource whose name ends in ".xml", in any letter case, is treated as a definition
      // candidate.
      List<string> resourceList = typeof(FTIndexDefinitionProvider).Assembly.GetManifestResourceNames().Where(x => x?.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) ?? false).ToList();

      var helper = new PrimeFTIndexDatabaseHelper(this.portal);
      var results = new Dictionary<string, FTIndexDefinition>();
      foreach (string iter in resourceList)
      {
        FTIndexDefinition definition = GetDefinitionFromResources(helper, iter);
        if (definition != null)
        {
          // When two resources declare the same Id, the first one in manifest order is kept and
          // the later one is only logged.
          if (results.ContainsKey(definition.Id))
          {
            FTIndexDefinitionProvider.ts.TraceEvent(TraceEventType.Error, 1, "Duplicate FullTextDefinition id: [" + definition.Id + "]");
          }
          else
          {
            results.Add(definition.Id, definition);
          }
        }
      }

      return results;
    }

    public FTIndexDefinition TryGetFullTextIndexDefinition(string id)
    {
      // Shortcut: only resources whose name contains the id, ignoring case, are considered. This
      // avoids parsing every definition when the file is named after its id.
      var resourceList = typeof(FTIndexDefinitionProvider).Assembly.GetManifestResourceNames()
      .Where(x => x?.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) == true
              && x?.IndexOf(id, StringComparison.InvariantCultureIgnoreCase) >= 0).ToList();

      if (resourceList.Count() == 1)
      {
        FTIndexDefinition definition = GetDefinitionFromResources(new PrimeFTIndexDatabaseHelper(this.portal), resourceList.Single());
        // The name match alone is not enough; the parsed Id must equal the requested id, ignoring
        // case. A parse failure gives null here and falls through to the full scan.
        if (string.Equals(definition?.Id, id, StringComparison.InvariantCultureIgnoreCase))
        {
          return definition;
        }
      }

      // Fallback when zero or several names matched, or when the Id differed. This lookup uses the
      // dictionary's default comparer, so it is case-sensitive.
      if (GetFullTextIndexDefinitions().TryGetValue(id, out var def))
      {
        return def;
      }

      return null;
    }

    private static FTIndexDefinition GetDefinitionFromResources(PrimeFTIndexDatabaseHelper helper, string definitionName)
    {
      var assembly = typeof(FTIndexDefinitionProvider).Assembly;

      using (var resourceReader = new StreamReader(assembly.GetManifestResourceStream(definitionName)))
      {
        string resxml = resourceReader.ReadToEnd();

        try
        {
          // The Source text is the assembly name followed by its version. The call to
          // GetLanguageNumber is also inside the try block, so its failures are logged like parse
          // errors.
          return FTIndexDefinition.Parse(resxml, $"{assembly.GetName().Name}, Version {assembly.GetName().Version}", helper.GetLanguageNumber());
        }
        catch (Exception e)
        {
          FTIndexDefinitionProvider.ts.TraceEvent(TraceEventType.Error, 1, "FullTextDefinition is invalid: {0}", e.Message);
        }
      }

      return null;
    }
  }
}
