/*
 * Tests for parsing full-text index definitions from XML. Each test builds the XML with the
 * Definition helper, passes it to FTIndexDefinition.Parse with a language id, and checks the
 * parsed parts, how definitions compare, and which inputs are rejected. The language id passed to
 * Parse replaces the {FTLANGUAGEID} placeholder in the SQL and also takes part in equality.
 */
using System;
using Xunit;

namespace Nortavex.FullTextSearch.Tests
{
    public class FTIndexDefinitionTests
    {
        /// <summary>
        /// Builds definition XML from defaults that Parse accepts, so a test overrides only the
        /// part it checks; a null views or tables argument leaves that element out entirely instead
        /// of writing it empty.
        /// </summary>
        private static string Definition(
            string command = "CREATE FULLTEXT INDEX ON vAccounts (Name LANGUAGE [{FTLANGUAGEID}]) KEY INDEX PK",
            string views = "vAccounts, vContacts",
            string tables = "tAccounts;tNotes",
            string version = "3.0",
            string type = "low")
        {
            return "<FullTextDefinition CodeVersion=\"" + version + "\" type=\"" + type + "\">" +
                   "<Id>Accounts</Id>" +
                   "<CreateSQL><Command>" + command + "</Command></CreateSQL>" +
                   (views == null ? "" : "<IndexedViews>" + views + "</IndexedViews>") +
                   (tables == null ? "" : "<IndexedTables>" + tables + "</IndexedTables>") +
                   "</FullTextDefinition>";
        }

        [Fact]
        public void Parse_ReadsIdCommandsAndIndexedObjects()
        {
            // The command has doubled spaces, a line break and a space before a comma, so the
            // expected result shows whitespace collapsing as well as placeholder substitution.
            var definition = FTIndexDefinition.Parse(Definition(command: "CREATE  FULLTEXT\n INDEX ON vContacts (Name , Town LANGUAGE [{FTLANGUAGEID}])"), "src", 1031);

            Assert.Equal("Accounts", definition.Id);
            Assert.Equal("src", definition.Source);
            // Traced: "CREATE  FULLTEXT\n INDEX" becomes "CREATE FULLTEXT INDEX", "Name , Town"
            // becomes "Name, Town", and "[{FTLANGUAGEID}]" including its brackets becomes the 1031
            // passed to Parse.
            Assert.Equal(new[] { "CREATE FULLTEXT INDEX ON vContacts (Name, Town LANGUAGE 1031)" }, definition.CreateIndexSql);
            Assert.Equal(new[] { "vAccounts", "vContacts" }, definition.IndexedViews);
            Assert.Equal(new[] { "tAccounts", "tNotes" }, definition.IndexedTables);
        }

        [Fact]
        public void Parse_EmptyText_GivesNoDefinition()
        {
            // Empty text gives null rather than an ArgumentException, unlike the malformed inputs
            // further down.
            Assert.Null(FTIndexDefinition.Parse("", 1031));
        }

        [Fact]
        public void Equals_IgnoresLayoutAndOrderButNotContent()
        {
            var stored = FTIndexDefinition.Parse(Definition(), 1031);
            // Same content with CRLF and indentation in the command, ";" instead of "," as
            // separator, padding spaces and reversed list order; it must still equal the stored
            // definition.
            var reformatted = FTIndexDefinition.Parse(Definition(
                command: "CREATE FULLTEXT INDEX\r\n   ON vAccounts (Name LANGUAGE [{FTLANGUAGEID}]) KEY INDEX PK",
                views: " vContacts ; vAccounts ",
                tables: "tNotes,tAccounts"), 1031);
            var otherView = FTIndexDefinition.Parse(Definition(views: "vAccounts"), 1031);
            // Identical XML parsed with language 1033 must differ, because the substituted
            // language id is part of the compared SQL.
            var otherLanguage = FTIndexDefinition.Parse(Definition(), 1033);

            Assert.Equal(stored, reformatted);
            Assert.NotEqual(stored, otherView);
            Assert.NotEqual(stored, otherLanguage);
        }

        /// <summary>
        /// Each row breaks one rule: code version 2.9, type "high", an empty command, and no views
        /// element together with empty tables.
        /// </summary>
        [Theory]
        [InlineData("2.9", "low", "CREATE X", "v", "t")]
        [InlineData("3.0", "high", "CREATE X", "v", "t")]
        [InlineData("3.0", "low", "", "v", "t")]
        [InlineData("3.0", "low", "CREATE X", null, "")]
        public void Parse_RejectsInvalidDefinitions(string version, string type, string command, string views, string tables)
        {
            Assert.Throws<ArgumentException>(() => FTIndexDefinition.Parse(Definition(command, views, tables, version, type), 1031));
        }

        [Fact]
        public void Parse_RejectsTextThatIsNotXml()
        {
            // Truncated XML must surface as an ArgumentException whose message starts with "Cannot
            // parse xml", not as an XML reader exception.
            var error = Assert.Throws<ArgumentException>(() => FTIndexDefinition.Parse("<FullTextDefinition", 1031));
            Assert.StartsWith("Cannot parse xml", error.Message);
        }
    }
}
