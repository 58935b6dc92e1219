/*
 * Checks how CustomSQLInfo.ToString joins its SQL sections.
 */
using System;
using Nortavex.Previews.Models;
using Xunit;

namespace Nortavex.Previews.Tests
{
    public class CustomSQLInfoTests
    {
        [Fact]
        public void ToString_JoinsSectionsInQueryOrderAndSkipsEmptyOptionalOnes()
        {
            var full = new CustomSQLInfo
            {
                VariablesSQLSection = "DECLARE @Id int = 1",
                SelectSQLSection = "SELECT *",
                FromSQLSection = "FROM tAccounts",
                WhereSQLSection = "WHERE Account_ID = @Id",
                OrderSQLSection = "ORDER BY Account_Name"
            };
            // Variables and order are left null and where is empty, so all three must be left out
            // of the text.
            var minimal = new CustomSQLInfo { SelectSQLSection = "SELECT *", FromSQLSection = "FROM tAccounts", WhereSQLSection = "" };

            string nl = Environment.NewLine;
            // The order is variables, select, from, where, order, and each section, the last one
            // included, ends with Environment.NewLine.
            Assert.Equal("DECLARE @Id int = 1" + nl + "SELECT *" + nl + "FROM tAccounts" + nl + "WHERE Account_ID = @Id" + nl + "ORDER BY Account_Name" + nl, full.ToString());
            Assert.Equal("SELECT *" + nl + "FROM tAccounts" + nl, minimal.ToString());
        }
    }
}
