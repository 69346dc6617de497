/*
 * Converts between Excel column letters and 1-based column numbers, and between R1C1 and A1 cell
 * parts. MonikerRangeResolver relies on R1C1ToA1 to turn a moniker's R1C1 references into A1
 * addresses.
 */
using System;
using System.Text.RegularExpressions;

namespace AM.Interop.Excel
{
	public class RangeName
	{
		public static string GetColumnName(int columnNumber)
		{
			if (columnNumber <= 0)
			{
				throw new ArgumentOutOfRangeException(StringResolver.ak(194272728));
			}
			int dividend = columnNumber;
			string columnName = string.Empty;
			// Bijective base 26 with A = 1. For 28: modulo (27 % 26) = 1 gives B and the dividend
			// becomes (28 - 1) / 26 = 1. Then modulo 0 gives A, so the result is AB.
			while (dividend > 0)
			{
				int modulo = (dividend - 1) % 26;
				columnName = Convert.ToChar(65 + modulo) + columnName;
				dividend = (dividend - modulo) / 26;
			}
			return columnName;
		}

		public static int GetColumnNumber(string columnName)
		{
			int columnNumber = 0;
			int placeValue = 1;
			int index = columnName.Length - 1;
			// Reads from right to left with place values 1, 26, 676 and so on, each letter worth
			// its offset from A plus one. AB is 2·1 + 1·26 = 28; an empty name gives 0.
			while (index >= 0)
			{
				columnNumber += ((columnName[index] - 'A') + 1) * placeValue;
				placeValue *= 26;
				index--;
			}
			return columnNumber;
		}

		public static string R1C1ToA1(string R1C1Name, char rowCapLetter, char colCapLetter)
		{
			// Splitting on both letters: R3C2 gives "", "3", "2" and becomes B3. C2 gives "", "2"
			// and becomes column B; R3 gives the row 3 alone. Any other shape throws.
			string[] parts = R1C1Name.Split(new char[]
			{
				rowCapLetter,
				colCapLetter
			});
			if (parts.Length == 3)
			{
				return RangeName.GetColumnName(int.Parse(parts[2])) + parts[1];
			}
			if (parts.Length == 2 && R1C1Name.Contains(colCapLetter.ToString()))
			{
				return RangeName.GetColumnName(int.Parse(parts[1]));
			}
			if (parts.Length == 2 && R1C1Name.Contains(rowCapLetter.ToString()))
			{
				return parts[1];
			}
			throw new ApplicationException(StringResolver.ak(194272723) + R1C1Name);
		}

		public static string A1ToR1C1(string A1Name)
		{
			string[] parts = Regex.Split(A1Name, StringResolver.ak(194272752));
			if (parts.Length == 2)
			{
				return StringResolver.ak(194272740) + parts[1] + StringResolver.ak(194272668) + RangeName.GetColumnNumber(parts[0]).ToString();
			}
			if (parts.Length == 1 && char.IsDigit(parts[0][0]))
			{
				return StringResolver.ak(194272740) + parts[0];
			}
			if (parts.Length == 1 && char.IsLetter(parts[0][0]))
			{
				return StringResolver.ak(194272668) + RangeName.GetColumnNumber(parts[0]).ToString();
			}
			throw new ApplicationException(StringResolver.ak(194272660) + A1Name);
		}
	}
}
