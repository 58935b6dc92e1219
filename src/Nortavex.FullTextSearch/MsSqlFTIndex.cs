/*
 * Turns user search text into a SQL Server full-text predicate and keeps the database's full-text
 * indexes in step with the shipped definitions. GetFulltextSearchSQL passes the text through
 * TranslateSearchQuery to get CONTAINS syntax. The number splitting, phone handling and quoting
 * work with internal placeholders until the last step replaces them with NEAR and OR. The result
 * is placed into a per-object query template loaded through the database helper. For maintenance,
 * GetDefinitionIdsForUpdate compares the definitions from the registered provider with the stored
 * ones. IndexDefinition then drops, records and recreates the indexes for each id, in an order
 * that keeps a list of created objects even when creation fails.
 */
namespace Nortavex.FullTextSearch
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.Globalization;
  using System.Linq;
  using System.Text;

  using OblaTec.BW2Browser;

  using Nortavex.Diagnostics.Extensions;

  public class MsSqlFTIndex : IFullTextSearch
	{
		 private static readonly TraceSource ts = new TraceSource("Portal.FTSearch");

		 /// <summary>
		 /// These tokens are replaced inside query templates loaded by boid. NEAR and OR exist only
		 /// during query building and are swapped for keywords at the end of TranslateSearchQuery.
		 /// </summary>
		 public const string QueryPlaceHolder = "[[[QUERY]]]";
		 public const string IdColumnPlaceHolder = "[{IDFIELD}]";
		 public const string LanguageIdPlaceHolder = "[{FTLANGUAGEID}]";
		 public const string NearPlaceHolder = "[{FTNEAR}]";
		 public const string OrPlaceHolder = "[{FTOR}]";

		 /// <summary>
		 /// Marks table names in the stored object list, so views and tables can be told apart when
		 /// they are dropped.
		 /// </summary>
		 private const string TablePrefix = "table:";

		 private readonly Portal Portal;
		 private readonly IFTIndexDatabaseHelper DatabaseHelper;

		 private readonly HashSet<string> LocalFilters;
		 private readonly HashSet<string> SuppressTopIds;

		 public MsSqlFTIndex(Portal portal)
		 {
			  this.Portal = portal;
			  this.DatabaseHelper = new PrimeFTIndexDatabaseHelper(this.Portal);
			  // The two sets hold the same keys, except that serverlog_id is only in LocalFilters.
			  // Lookups lower-case the key first, so these entries must stay lower case.
			  this.LocalFilters = new HashSet<string>() { "stream_id", "textelement_id", "translation_id", "number_id", "registryentry_id", "userregistryentry_id", "image_id", "itemrule_id", "hotkey_id", "role_id", "securitygroup_id", "cube_id", "rolesecurity_id", "ftdefinition_id", "gridfilter_id", "jobengineentry_id", "serverlog_id" };
			  this.SuppressTopIds = new HashSet<string>() { "stream_id", "textelement_id", "translation_id", "number_id", "registryentry_id", "userregistryentry_id", "image_id", "itemrule_id", "hotkey_id", "role_id", "securitygroup_id", "cube_id", "rolesecurity_id", "ftdefinition_id", "gridfilter_id", "jobengineentry_id" };
		 }

		 public string GetFulltextSearchSQL(string query, long boid, string idColumn)
		 {
			  string strFTQuery = this.TranslateSearchQuery(query);
			  // "0=1" is a predicate that matches no row. It is returned on its own, without a
			  // template, when the query yields no usable search term.
			  if ("0=1".Equals(strFTQuery))
			  {
					return strFTQuery;
			  }

			  string ftSQL = this.DatabaseHelper.LoadFTQueryTemplate(boid);
			  ftSQL = this.ReplaceLanguageInQueryTemplate(ftSQL);

			  // An empty template becomes the always-true "1=1", so the remaining replacements run
			  // on a predicate that does not filter.
			  if (string.IsNullOrEmpty(ftSQL))
			  {
					ftSQL = "1=1";
			  }

			  // The translated query already has its single quotes doubled, so wrapping it in
			  // quotes gives a valid SQL string literal.
			  string ftQuery = ftSQL.Replace(IdColumnPlaceHolder, idColumn).Replace(QueryPlaceHolder, "'" + strFTQuery + "'");

			  if (ftQuery.IndexOf("[[[LIKEQUERY]]]") > 0)
			  {
					string strSimpleLIKEQuery = TextConverter.EscapeSqlLIKE(query, true, true, false);
					ftQuery = ftQuery.Replace("[[[LIKEQUERY]]]", strSimpleLIKEQuery);
			  }

			  if (ftQuery.IndexOf("[[[PREPROCESSSEARCHSTRINGQUERY]]]") > 0)
			  {
					string searchString = query;
					// Surrounding double quotes are removed so that only the inner text is sent to
					// the preprocessing function.
					if (searchString.StartsWith("\"") && searchString.EndsWith("\"") && searchString.Length > 1)
					{
						 searchString = searchString.Substring(1, searchString.Length - 2);
					}

					// check use wildcard
					bool useWildcard = false;
					// A trailing star removes every star in the string, and a single star is
					// appended again after preprocessing.
					if (searchString.EndsWith("*"))
					{
						 searchString = searchString.Replace("*", "");
						 useWildcard = true;
					}

					// Generate SQL query
					searchString = Convert.ToString(Portal.GetSQLValue("SELECT dbo.BW2_PreprocessSearchString ('" + searchString.Replace("'", "''") + "')"));

					if (useWildcard)
					{
						 searchString += "*";
					}

					// The preprocessed text is quoted twice: double quotes make it a full-text
					// phrase and single quotes make it a SQL literal.
					ftQuery = ftQuery.Replace("[[[PREPROCESSSEARCHSTRINGQUERY]]]", "'\"" + searchString.Replace("'", "''") + "\"'");
			  }

			  return ftQuery;
		 }

		 public bool UseLocalFilter(string filterKey)
		 {
			  // Keys are compared in lower case, so "Stream_ID" matches "stream_id".
			  filterKey = filterKey.ToLower(CultureInfo.InvariantCulture);
			  if (this.LocalFilters.Contains(filterKey))
			  {
					return true;
			  }

			  return false;
		 }

		 /// <summary>
		 /// The result depends only on whether the lower-cased key is in SuppressTopIds.
		 /// </summary>
		 public bool SuppressTop(string filterKey, bool isPrefix = false)
		 {
			  filterKey = filterKey.ToLower(CultureInfo.InvariantCulture);
			  if (this.SuppressTopIds.Contains(filterKey))
			  {
					return true;
			  }

			  return false;
		 }

		 private string ReplaceLanguageInQueryTemplate(string queryTemplate)
		 {
			  if (string.IsNullOrEmpty(queryTemplate))
			  {
					return queryTemplate;
			  }

			  try
			  {
					int lngLanguageCodePage = this.DatabaseHelper.GetLanguageNumber();
					// The explicit placeholder wins. The literal "LANGUAGE 0" is patched only when
					// the template has no placeholder.
					if (queryTemplate.IndexOf(LanguageIdPlaceHolder) > -1)
					{
						 queryTemplate = queryTemplate.Replace(LanguageIdPlaceHolder, lngLanguageCodePage.ToString());
					}
					else if (queryTemplate.IndexOf("LANGUAGE 0", StringComparison.InvariantCultureIgnoreCase) > -1)
					{
						 queryTemplate = queryTemplate.Replace("LANGUAGE 0", "LANGUAGE " + lngLanguageCodePage.ToString());
					}
			  }
			  catch (Exception ex)
			  {
					// On failure the template is returned as it was, with the error logged, so the
					// search still runs without a patched language.
					ts.TraceEvent(TraceEventType.Error, 1, "Failed to patch language id in query template '{0}': {1}", queryTemplate, ex.Message);
			  }
			  return queryTemplate;
		 }

		 private string ReplaceDotsInNumbersByNearBackwardParser(string word, bool useWildcard)
		 {
			  // this method parses the string backwards e.g. 1.2.3.4 => (1.234) OR (1.23 NEAR 4) OR (1.2 NEAR 3.4) OR (1.2 NEAR 3 NEAR 4)
			  // notices for simple strings these correspond to a backslash removal
			  // 1.2.3.4 => 1.234 , 1.2.3.4 => 1.2 *.3 *.4, 1.2.3.4 => 1.2.3 *.4
			  int numberOfNearsDeep = 0;
			  // Trailing dots carry no segment, so they are removed before splitting.
			  while (word.EndsWith("."))
			  {
					word = word.Remove(word.Length - 1);
			  }

			  // Set the first time a numeric pair is found and never reset. At most one
			  // alternative group is ever added, so the list holds one or two entries.
			  bool isAddedAlready = false;
			  var groupedKeywords = new List<String>();
			  groupedKeywords.Add("");
			  string[] keywords = word.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
			  // Segments are walked from right to left and each new part is put in front of every
			  // group. Example: "1.2.3" gives ("1"[NEAR]"2.3")[OR]("1"[NEAR]"2"[NEAR]"3"), and
			  // "abc.def" gives "abc"[NEAR]"def".
			  for (int i = keywords.Length - 1; i >= 0; i--)
			  {
					if (i != 0)
					{
						 string searchTerm = keywords[i - 1] + "." + keywords[i];
						 // Two neighbouring segments that form a number are kept together as one
						 // decimal term, and split in the alternative group.
						 if (Double.TryParse(searchTerm, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out double res))
						 {
							  var searchReplaceValue = new StringBuilder();
							  var directSearchValue = new StringBuilder();
							  // A NEAR is placed in front only when more segments remain to the
							  // left of this pair.
							  if (i > 1)
							  {
									searchReplaceValue.Append(NearPlaceHolder);
									directSearchValue.Append(NearPlaceHolder);
							  }

							  searchReplaceValue.Append("\"")
									.Append(searchTerm);
							  directSearchValue.Append("\"")
									.Append(String.Join("\"" + NearPlaceHolder + "\"", new String[] { keywords[i - 1], keywords[i] }));

							  // The star goes only on the rightmost segment, where the original
							  // wildcard was.
							  if (useWildcard && i == keywords.Length - 1)
							  {
									searchReplaceValue.Append("*");
									directSearchValue.Append("*");
							  }

							  searchReplaceValue.Append("\"");
							  directSearchValue.Append("\"");

							  // The count is taken before the loop, so a group added inside the
							  // loop is not prefixed again in this same step.
							  numberOfNearsDeep = groupedKeywords.Count;      // safe!!!
							  for (int j = 0; j < numberOfNearsDeep; j++)
							  {
									String postFix = groupedKeywords[j];
									groupedKeywords[j] = searchReplaceValue.ToString() + postFix;
									if (!isAddedAlready)
									{
										 isAddedAlready = true;
										 groupedKeywords.Add(directSearchValue.ToString() + postFix);
									}
							  }

							  //end dots
							  i--;
						 }
						 else
						 {
							  // The segment does not form a number with its left neighbour, so it
							  // is joined to the groups by NEAR on its own.
							  var searchReplaceValue = new StringBuilder();
							  searchReplaceValue.Append(NearPlaceHolder).Append("\"").Append(keywords[i]);

							  if (useWildcard && i == keywords.Length - 1)
							  {
									searchReplaceValue.Append("*");
							  }

							  searchReplaceValue.Append("\"");
							  for (int j = 0; j < groupedKeywords.Count; j++)
							  {
									groupedKeywords[j] = searchReplaceValue.ToString() + groupedKeywords[j];
							  }
						 }
					}
					else //first word in string
					{
						 // The leftmost segment has nothing to its left, so it gets no NEAR
						 // prefix.
						 var searchReplaceValue = new StringBuilder();
						 searchReplaceValue.Append("\"").Append(keywords[i]);

						 if (useWildcard && i == keywords.Length - 1)
						 {
							  searchReplaceValue.Append("*");
						 }

						 searchReplaceValue.Append("\"");
						 for (int j = 0; j < groupedKeywords.Count; j++)
						 {
							  groupedKeywords[j] = searchReplaceValue.ToString() + groupedKeywords[j];
						 }
					}
			  }
			  var replaceString = new StringBuilder();

			  // make nested or statements
			  if (groupedKeywords.Count == 1)
			  {
					// With one group, no OR and parentheses are needed.
					replaceString.Append(groupedKeywords[0]);
			  }
			  else
			  {
					for (int j = 0; j < groupedKeywords.Count; j++)
					{
						 if (j > 0)
						 {
							  replaceString.Append(OrPlaceHolder);
						 }
						 // Example: two groups become (g0)[OR](g1). TranslateSearchQuery later
						 // wraps the whole token in parentheses.
						 replaceString.Append("(").Append(groupedKeywords[j]).Append(")");
					}
			  }
			  return replaceString.ToString();
		 }

		 private string ReplaceDotsInNumbersByNear(string query)
		 {
			  var newQuery = new StringBuilder();
			  // Each space-separated word is handled on its own, and the results are joined again
			  // with single spaces.
			  string[] queryArr = query.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			  foreach (string curWordRaw in queryArr)
			  {
					string curWord = curWordRaw;
					bool usedWildCard = false;
					// Trailing stars and dots are removed. The wildcard flag reflects the
					// character nearest the word body, so "1.2*" has a wildcard and "1.2*." does
					// not.
					while (curWord.EndsWith(".") || curWord.EndsWith("*"))
					{
						 if (curWord.EndsWith("*"))
						 {
							  usedWildCard = true;
						 }
						 else if (curWord.EndsWith("."))
						 {
							  usedWildCard = false;
						 }
						 curWord = curWord.Remove(curWord.Length - 1);
					}
					// Words without a dot are kept as they are, with their star added back.
					if (curWord.IndexOf('.') > -1)
					{
						 // A word that parses as one number is searched both as written and as
						 // NEAR-joined parts. Example: "1.5*" becomes ("1.5*")[OR]("1"[NEAR]"5*").
						 if (Double.TryParse(curWord, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out double xz))
						 {
							  // add direct search
							  // direct search is executed if:
							  // 1. simple number e.g. 1.2 and 1.2 was found
							  // 2. number with long tail e.g. 1.2.3.4.5 and  1.2.3.4.5 or 1.2.3.4 was found
							  newQuery.Append("(\"").Append(curWord);
							  if (usedWildCard)
							  {
									newQuery.Append("*");
							  }

							  newQuery.Append("\")" + OrPlaceHolder + "(\"");
							  while (curWord.EndsWith("."))
							  {
									curWord = curWord.Remove(curWord.Length - 1);
							  }
							  string[] keywords = curWord.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
							  newQuery.Append(string.Join("\"" + NearPlaceHolder + "\"", keywords));
							  if (usedWildCard)
							  {
									newQuery.Append("*");
							  }

							  newQuery.Append("\") ");
						 }
						 else
						 {
							  // Words with dots that do not parse as one number go to the backward
							  // parser.
							  newQuery.Append(this.ReplaceDotsInNumbersByNearBackwardParser(curWord, usedWildCard) + " ");
						 }
					}
					else
					{
						 newQuery.Append(curWord);
						 if (usedWildCard)
						 {
							  newQuery.Append("*");
						 }

						 newQuery.Append(" ");
					}

			  }
			  return newQuery.ToString().Trim();
		 }

		 /// <summary>
		 /// This method continues the search to search for valid phone numbers
		 /// </summary>
		 /// <param name="query">Original Search Query</param>
		 /// <returns>Search query with + replaced by NEAR or with the whitespaces removed</returns>
		 private string TryToMakePhoneReplacement(string query)
		 {
			  // The whole query counts as a phone number only if every character is a digit,
			  // whitespace or '+'. An empty query also qualifies and gives an empty result.
			  bool isPhone = true;
			  for (int i = 0; isPhone && i < query.Length; i++)
			  {
					isPhone = isPhone && (Char.IsDigit(query[i]) || Char.IsWhiteSpace(query[i]) || '+'.Equals(query[i]));
			  }
			  if (isPhone) // because '+' != ' '
			  {
					var sb = new StringBuilder();

					var split = query.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
					// Example: "+41 79 123" becomes "+41"[NEAR]"79"[NEAR]"123". A single token is
					// returned with no quotes.
					if (split.Length > 1)
					{
						 sb.Append("\"").Append(String.Join("\"" + NearPlaceHolder + "\"", split)).Append("\"");
					}
					else
					{
						 sb.Append(String.Join("", split));
					}

					return sb.ToString();
			  }
			  return query;
		 }

		 private string TranslateSearchQuery(string query)
		 {
			  query = query.Trim();
			  var strResultFTSearch = new StringBuilder();

#pragma warning disable SEC0117 // Potential SQL Injection detected
			  // Single quotes are doubled here, before any other step, so every branch below
			  // returns text that can go inside a SQL literal.
			  query = query.Replace("'", "''"); // escape single quotes
#pragma warning restore SEC0117 // Potential SQL Injection detected

			  // check wether query contains qoutes at start and end
			  if (query.StartsWith("\"") && query.EndsWith("\""))
			  {
					// A query quoted at both ends is searched as one exact phrase. Inner quotes
					// are removed and no inflection is added.
					query = "\"" + query.Replace("\"", "") + "\"";
					return query;
			  }

			  // Any other double quotes are removed so that the code below controls all quoting.
			  query = query.Replace("\"", "");
			  query = this.ReplaceDotsInNumbersByNear(query);
			  // Phone handling runs only when the number step added no placeholder, so the two
			  // kinds of NEAR rewriting never combine.
			  if (query.IndexOf(NearPlaceHolder) <= -1 && query.IndexOf(OrPlaceHolder) <= -1)
			  {
					query = this.TryToMakePhoneReplacement(query);
			  }
			  // Placeholder groups contain no spaces, so each one survives this split as a single
			  // token.
			  string[] arrSplit = query.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			  int i;

			  for (i = 0; i < arrSplit.Length; i++)
			  {
					string strSplit = arrSplit[i].Trim();

					// A lone star is not a valid term and is skipped.
					if (strSplit.Length > 0 && !"*".Equals(strSplit))
					{
						 // A token starting with "NEAR" is added as it is, without quotes or
						 // parentheses.
						 if (strSplit.StartsWith("NEAR"))
						 {
							  strResultFTSearch.Append(strSplit + " AND ");
						 }
						 else if (strSplit.IndexOf(NearPlaceHolder) > -1 || strSplit.IndexOf(OrPlaceHolder) > -1)
						 {
							  // Tokens with NEAR or OR placeholders already carry their own quotes
							  // and only need parentheses.
							  strResultFTSearch.Append("(" + strSplit + ") AND ");
						 }
						 else
						 {
							  // Tokens that are not already quoted get double quotes, which
							  // full-text syntax needs for prefix and phrase terms.
							  if (!strSplit.StartsWith("\"") || !strSplit.EndsWith("\""))
							  {
									strSplit = "\"" + strSplit + "\"";
							  }
							  // Prefix terms cannot use FORMSOF, so a token with a star is matched
							  // literally.
							  if (strSplit.IndexOf("*") > -1)
							  {
									strResultFTSearch.Append("(" + strSplit + ") AND ");
							  }
							  else
							  {
									// Example: the query "run fast" gives (FORMSOF (INFLECTIONAL,
									// "run")) AND (FORMSOF (INFLECTIONAL, "fast")).
									strResultFTSearch.Append("(FORMSOF (INFLECTIONAL, " + strSplit + ")) AND ");
							  }
						 }
					}
			  }
			  // Placeholders are turned into keywords only after the token loop, so the spaces
			  // they add cannot split a token.
			  strResultFTSearch.Replace(NearPlaceHolder, " NEAR ");
			  strResultFTSearch.Replace(OrPlaceHolder, " OR ");
			  // Each added term ends with " AND ", so a length above 6 means at least one term was
			  // added. The last five characters remove the trailing " AND ".
			  if (strResultFTSearch.Length > 6)
			  {
					strResultFTSearch.Remove(strResultFTSearch.Length - 5, 5);
			  }
			  else
			  {
					return "0=1"; //none of the keywords are valid, so no search result is expected
			  }
			  return strResultFTSearch.ToString();
		 }

		 public IEnumerable<string> GetDefinitionIdsForUpdate()
		 {
			  ts.Verbose0("Started ReindexAll");
			  // New definitions come from the provider registered in the container, while
			  // currentIndices maps each stored id to its stored XML.
			  IDictionary<string, FTIndexDefinition> newFtIndices = ContainerFactory.GetItem<IFTIndexDefinitionProvider>(null).GetFullTextIndexDefinitions();

			  Dictionary<string, string> currentIndices = this.DatabaseHelper.GetFullTextIndexDefinitions();

			  ts.Verbose0(string.Format("ReindexAll have found {0} existing definitions and {1} new definitions.", currentIndices.Count, newFtIndices.Count));

			  // first check partly indexing
			  var addedIndex = newFtIndices.Keys.Except(currentIndices.Keys).ToArray();
			  // Ids that are stored but no longer provided are returned too. IndexDefinition then
			  // finds no definition and only drops them.
			  var removedIndex = currentIndices.Keys.Except(newFtIndices.Keys).ToArray();

			  // check change indexing
			  var ftToUpdate = new List<string>();
			  foreach (string xid in newFtIndices.Keys.Intersect(currentIndices.Keys))
			  {
					try
					{
						 FTIndexDefinition newFtIndex = newFtIndices[xid];
						 // An empty stored XML parses to null, and Equals with null is false, so
						 // that id is scheduled for update.
						 FTIndexDefinition oldFtIndex = FTIndexDefinition.Parse(currentIndices[xid], this.DatabaseHelper.GetLanguageNumber());

						 // The language number is applied to both sides, so a change of language
						 // also causes an update.
						 if (!newFtIndex.Equals(oldFtIndex))
						 {
							  ftToUpdate.Add(xid);
						 }
					}
					catch (Exception e)
					{
						 // NOTE: when there is missing columns in ft indexing we just skip it and log warning for later analysis
						 ts.TraceEvent(TraceEventType.Error, 1, "Indexing of object (id={0}) is skipped. Description can not be parsed: [{1}]", xid, e.Message);
					}
			  }

			  ts.Information0(string.Format("ReindexAll have found {0} fulltext indexes to add, {1} to remove and {2} to update.", addedIndex.Length, removedIndex.Length, ftToUpdate.Count));

			  // Union removes duplicates, so each id appears at most once.
			  return addedIndex.Union(removedIndex).Union(ftToUpdate);
		 }

		 public void IndexDefinition(string id)
		 {
			  // A null definition means the id is not provided any more, and
			  // ExecuteAndUpdateFulltextDefinition then only removes it.
			  FTIndexDefinition indexDefinition = ContainerFactory.GetItem<IFTIndexDefinitionProvider>(null).TryGetFullTextIndexDefinition(id);
			  this.ExecuteAndUpdateFulltextDefinition(id, indexDefinition);
		 }

		 /// <summary>
		 /// The order matters: it drops what the stored list names, deletes the record, and saves
		 /// the new object list with an empty definition before creating anything. The full XML is
		 /// saved only after every command succeeds, so a failure never leaves a stored definition
		 /// that matches indexes which were not built.
		 /// </summary>
		 private void ExecuteAndUpdateFulltextDefinition(string id, FTIndexDefinition newDefinition)
		 {
			  ts.Information0("Updating index for [" + id + "]");
			  try
			  {
					// The stored object list, not the new definition, decides what is dropped, so
					// objects that were removed from the definition are still cleaned up.
					string existingIndexes = this.DatabaseHelper.LoadFTIndexedViews(id);
					if (!string.IsNullOrEmpty(existingIndexes))
					{
						 (IEnumerable<string> indexedViews, IEnumerable<string> indexedTables) = this.ParseExistingIndexedObjectsString(existingIndexes);
						 this.DatabaseHelper.DropFTIndexes(indexedViews, indexedTables);
					}

					this.DatabaseHelper.DeleteCurrentIndexedFTDefinition(id);

					if (newDefinition != null) // null means we already cleared this definition and we are done here
					{
						 string existingIndexesToSave = this.BuildExistingIndexedObjectsString(newDefinition.IndexedViews, newDefinition.IndexedTables);
						 this.DatabaseHelper.SaveCurrentIndexedFTDefinition(id, string.Empty, existingIndexesToSave);

						 try
						 {
							  this.DatabaseHelper.CreateFTIndexes(newDefinition.CreateIndexSql);
						 }
						 catch (Exception) // drop partially added indexes if any
						 {
							  // If a create fails, the stored record of the objects is kept for the
							  // next drop and the exception is rethrown to the outer handler.
							  this.DatabaseHelper.SaveCurrentIndexedFTDefinition(id, string.Empty, existingIndexesToSave);
							  throw;
						 }

						 // The full definition XML is saved only here, after every create command
						 // has succeeded.
						 this.DatabaseHelper.SaveCurrentIndexedFTDefinition(id, newDefinition.DefinitionXml, existingIndexesToSave);
					}
			  }
			  catch (Exception ex)
			  {
					// The error is logged and rethrown, so the caller sees every failure.
					ts.Error1(ex, "Failed to proceed fulltext indexing for object id=[{0}]", id);
					ts.Verbose0("Error occured for values: id={0}, newDefinition='{1}'", id, newDefinition);
					throw;
			  }
		 }

		 private string BuildExistingIndexedObjectsString(IEnumerable<string> views, IEnumerable<string> tables)
		 {
			  // Views are written as they are and tables get the "table:" prefix. Views [A, B]
			  // with table [T] give "A,B,table:T".
			  var sb = new StringBuilder(string.Join(",", views));
			  if (tables.Any())
			  {
					if (sb.Length > 0)
					{
						 sb.Append(",");
					}

					_ = sb.Append(string.Join(",", tables.Select(x => TablePrefix + x)));
			  }

			  return sb.ToString();
		 }

		 private (IEnumerable<string> indexedViews, IEnumerable<string> indexedTables) ParseExistingIndexedObjectsString(string existingIndexes)
		 {
			  if (string.IsNullOrEmpty(existingIndexes))
			  {
					return (Enumerable.Empty<string>(), Enumerable.Empty<string>());
			  }

			  var views = new List<string>();
			  var tables = new List<string>();
			  // This is the reverse of BuildExistingIndexedObjectsString. Entries with the prefix
			  // are tables with the prefix removed, and all other entries are views.
			  foreach (var index in existingIndexes.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
			  {
					if (index.StartsWith(TablePrefix))
					{
						 // remove prefix
						 tables.Add(index.Replace(TablePrefix, string.Empty));
					}
					else
					{
						 views.Add(index);
					}
			  }

			  return (views, tables);
		 }
	}
}
