/*
 * Checks how a query definition joins its stored where clause with an extra filter when it builds
 * the SQL statement.
 */
using Nortavex.Controls.Dashboard.DataSource;
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class QueryDefinitionTests
	{
		/// <summary>
		/// Sets the stored select and where through reflection on the base type instead of by
		/// assignment.
		/// </summary>
		private class Query : QueryDefinition
		{
			public Query(string select, string where)
			{
				typeof(QueryDefinition).GetProperty(nameof(SqlSelect)).SetValue(this, select);
				typeof(QueryDefinition).GetProperty(nameof(SqlWhere)).SetValue(this, where);
			}

			/// <summary>
			/// Passes null as the second argument of GetSqlStatement.
			/// </summary>
			public string Sql(string whereFilterSql) => GetSqlStatement(whereFilterSql, null);
		}

		[Fact]
		public void Filter_restricts_every_branch_of_an_or_in_the_stored_where()
		{
			var query = new Query("SELECT * FROM tbw2Sales", "Region = 'N' OR Region = 'S'");

			// The stored where is wrapped in parentheses before AND, so both branches of its OR
			// are limited by the year filter.
			Assert.Equal("SELECT * FROM tbw2Sales WHERE (Region = 'N' OR Region = 'S') AND (Year = 2024)", query.Sql("(Year = 2024)"));
		}
	}
}
