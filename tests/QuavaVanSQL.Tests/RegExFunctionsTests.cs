/*
 * Calls the regex functions' static methods directly with SqlString arguments, with no database
 * involved. It covers scalar match and replace, the table-valued matches function with its row
 * filler, and e-mail validation, and checks how each one treats SQL NULL.
 */
using System.Data.SqlTypes;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

namespace QuavaVan.SQL.Tests
{
    /// <summary>The regex functions that the SQL Server host registers (dbo.fnAlreTorRegex...), called directly.</summary>
    public class RegExFunctionsTests
    {
        [Fact]
        public void MatchAndReplaceFollowThePatternAndGiveNullForANullArgument()
        {
            Assert.True(RegExFunctions.RegexMatch("Order 2024-17", @"\d{4}-\d+").Value);
            Assert.False(RegExFunctions.RegexMatch("Order", @"\d").Value);
            // A NULL argument yields a NULL SqlBoolean rather than false, and replace does the
            // same for a NULL replacement.
            Assert.True(RegExFunctions.RegexMatch(SqlString.Null, ".").IsNull);
            Assert.Equal("a-b-c", RegExFunctions.RegexReplace("a  b   c", @"\s+", "-").Value);
            Assert.True(RegExFunctions.RegexReplace("abc", "b", SqlString.Null).IsNull);
        }

        [Fact]
        public void MatchesYieldOneRowPerMatchWithTheWholeMatchedText()
        {
            // Each enumerated item goes through FillMatches, the row filler. The pattern has a
            // capture group, yet each row holds the whole match, "id=12", not "12".
            var rows = RegExFunctions.RegexMatches("id=12, id=345", @"id=(\d+)").Cast<object>().Select(m =>
            {
                RegExFunctions.FillMatches(m, out SqlString value);
                return value.Value;
            }).ToList();
            Assert.Equal(new[] { "id=12", "id=345" }, rows);
            // A NULL pattern gives a null sequence, not an empty one.
            Assert.Null(RegExFunctions.RegexMatches("x", SqlString.Null));
        }

        [Fact]
        public void AnEmailAddressIsValidatedAndEmptyInputIsFalseNotNull()
        {
            Assert.True(RegExFunctions.ValidateEmail("ann.example+hr@mail.example.com").Value);
            Assert.False(RegExFunctions.ValidateEmail("ann..example@mail.com").Value);
            Assert.False(RegExFunctions.ValidateEmail("ann@localhost").Value);
            Assert.False(RegExFunctions.ValidateEmail("   ").Value);
            // Unlike match and replace, NULL input comes back as a non-null false.
            Assert.False(RegExFunctions.ValidateEmail(SqlString.Null).IsNull);
        }
    }
}
