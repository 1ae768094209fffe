using System;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.Collections;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.Server;

namespace QuavaVan.SQL
{
    /// <summary>
    /// RegexMatch, RegexMatches and RegexReplace return null when any argument is null.
    /// RegexMatches yields no rows in that case.
    /// </summary>
    public class RegExFunctions
    {
        //Verifies a match in a regualr expression pattern
        [Microsoft.SqlServer.Server.SqlFunction(IsDeterministic = true, IsPrecise = true)]
        public static SqlBoolean RegexMatch(SqlString input, SqlString pattern) => (input.IsNull || pattern.IsNull ? SqlBoolean.Null : Regex.IsMatch(input.Value, pattern.Value));
        //Verifies multiple matches in a regual expression pattern
        [Microsoft.SqlServer.Server.SqlFunction(IsDeterministic = true, IsPrecise = false, FillRowMethodName = "FillMatches", TableDefinition = "MatchValue NVARCHAR(MAX)")]
        public static IEnumerable RegexMatches(SqlString input, SqlString pattern) => (input.IsNull || pattern.IsNull ? null : Regex.Matches(input.Value, pattern.Value));
        /// <summary>
        /// Called once per element yielded by RegexMatches to fill one row. Each element is a
        /// Match, so MatchValue is the full matched text and capture groups are not returned.
        /// </summary>
        public static void FillMatches(object matchObj, out SqlString MatchValue)
        {
            Match match = (Match)matchObj;
            MatchValue = new SqlString(match.Value);
        }
        //Replaces characters with regular expressions
        [Microsoft.SqlServer.Server.SqlFunction(IsDeterministic = true, IsPrecise = false)]
        public static SqlString RegexReplace(SqlString input, SqlString pattern, SqlString replacement) => (
            input.IsNull || pattern.IsNull || replacement.IsNull ? SqlString.Null :
           new SqlString(Regex.Replace(input.Value, pattern.Value, replacement.Value))
           );
        //Validates that the string is an email.
        //A email cannot have double dots in a row
        //First  letters can be any alphanumberic character ( a-z , A-Z , 0-9), underscore(_), percent(%), pluses(+), minuses(-), or other dots (.)
        //Followed by an '@' and a valid domain (same characters as the first but without underscore(_), percent(%) or pluses(+)). Ends in a . and a domain ending
        [Microsoft.SqlServer.Server.SqlFunction(IsDeterministic = true, IsPrecise = false)]
        public static SqlBoolean ValidateEmail(SqlString email)
        {
            //Verifies there is a email
            if (email.IsNull || email.Value.Trim().Length == 0)
            {
                // Null, empty and whitespace-only input all return false, never null, unlike the
                // other functions here.
                return SqlBoolean.False;
            }
            //The REGEX that prevents double dots
            string pattern = @"^(?!.*\.\.)[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,}$";
            Regex regex = new Regex(pattern);
            if (regex.IsMatch(email.Value))
            {
                return SqlBoolean.True;
            }
            else
            {
                return SqlBoolean.False;
            }
        }
    }
}
