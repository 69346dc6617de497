/*
 * Tests RangeName. It converts column numbers to letter names and back, and turns R1C1 references,
 * written with letters the caller chooses for row and column, into A1 text. It also checks which
 * inputs are refused.
 */
using System;
using AM.Interop.Excel;
using Xunit;

namespace Calmeto.Tests.AM
{
    public class RangeNameTests
    {
        /// <summary>
        /// Column names count in base 26 with no zero digit. So 27 is AA, 702 = 26*26 + 26 is ZZ,
        /// and the next column, 703, is AAA.
        /// </summary>
        [Theory]
        [InlineData(1, "A")]
        [InlineData(26, "Z")]
        [InlineData(27, "AA")]
        [InlineData(702, "ZZ")]
        [InlineData(703, "AAA")]
        public void ColumnNumbersAndNamesConvertBothWays(int number, string name)
        {
            Assert.Equal(name, RangeName.GetColumnName(number));
            Assert.Equal(number, RangeName.GetColumnNumber(name));
        }

        [Theory]
        [InlineData(0)]
        [InlineData(-3)]
        public void ColumnBelowOneIsRefused(int number) =>
            Assert.Throws<ArgumentOutOfRangeException>(() => RangeName.GetColumnName(number));

        /// <summary>
        /// A row alone gives just the row number, and a column alone gives just the letters. With Z
        /// and S as the letters, "Z3S28" is read like R3C28, so it gives AB3.
        /// </summary>
        [Theory]
        [InlineData("R3C28", 'R', 'C', "AB3")]
        [InlineData("R5", 'R', 'C', "5")]
        [InlineData("C703", 'R', 'C', "AAA")]
        [InlineData("Z3S28", 'Z', 'S', "AB3")]
        [InlineData("S2", 'Z', 'S', "B")]
        public void R1C1InTheUsersLettersGivesA1(string r1c1, char row, char column, string a1) =>
            Assert.Equal(a1, RangeName.R1C1ToA1(r1c1, row, column));

        /// <summary>
        /// These are refused: A1 text, R1C1 text when the letters are Z and S, and a reference with
        /// a repeated column part.
        /// </summary>
        [Theory]
        [InlineData("A1", 'R', 'C')]
        [InlineData("R1C1", 'Z', 'S')]
        [InlineData("R1C2C3", 'R', 'C')]
        public void UnreadableReferenceIsRefused(string reference, char row, char column) =>
            Assert.Throws<ApplicationException>(() => RangeName.R1C1ToA1(reference, row, column));
    }
}
