/*
 * Covers the prefixes of pattern strings. A plain pattern is a case-sensitive regex, nocase@
 * ignores case and not@ inverts the result. Both prefixes may be stacked in either order and in
 * any letter case.
 */
using Jalvaria.DBGhost.Common;
using Xunit;

namespace JalvariaDBGhostCommon.Tests
{
    public class JalvariaRegexTests
    {
        [Fact]
        public void PlainPatternIsCaseSensitive()
        {
            Assert.True(JalvariaRegex.IsMatch("tblOrders", "^tbl"));
            Assert.False(JalvariaRegex.IsMatch("TBLOrders", "^tbl"));
        }

        [Fact]
        public void NotAndNoCasePrefixesInEitherOrderAndAnyCase()
        {
            Assert.True(JalvariaRegex.IsMatch("TBLOrders", "nocase@^tbl"));
            Assert.False(JalvariaRegex.IsMatch("tblOrders", "not@^tbl"));
            // Ignoring case, ^tbl matches TBLOrders; NOT then turns that true into false.
            Assert.False(JalvariaRegex.IsMatch("TBLOrders", "NoCase@NOT@^tbl"));
            Assert.True(JalvariaRegex.IsMatch("Orders", "not@nocase@^tbl"));
        }
    }
}
