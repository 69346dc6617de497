using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Runtime;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Security.Cryptography;
using System.Security.Permissions;
using System.Text.RegularExpressions;
using System.Runtime.Versioning;
#pragma warning disable 1699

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
			int num = columnNumber;
			string text = string.Empty;
			while (num > 0)
			{
				int num2 = (num - 1) % 26;
				text = Convert.ToChar(65 + num2) + text;
				num = (num - num2) / 26;
			}
			return text;
		}

		public static int GetColumnNumber(string columnName)
		{
			int num = 0;
			int i = 1;
			int j = columnName.Length - 1;
			while (j >= 0)
			{
				num += ((int)(columnName[j] - 'A') + 1) * i;
				i *= 26;
				j--;
			}
			return num;
		}

		public static string R1C1ToA1(string R1C1Name, char rowCapLetter, char colCapLetter)
		{
			string[] array = R1C1Name.Split(new char[]
			{
				rowCapLetter,
				colCapLetter
			});
			if (array.Length == 3)
			{
				return RangeName.GetColumnName(int.Parse(array[2])) + array[1];
			}
			if (array.Length == 2 && R1C1Name.Contains(colCapLetter.ToString()))
			{
				return RangeName.GetColumnName(int.Parse(array[1]));
			}
			if (array.Length == 2 && R1C1Name.Contains(rowCapLetter.ToString()))
			{
				return array[1];
			}
			throw new ApplicationException(StringResolver.ak(194272723) + R1C1Name);
		}

		public static string A1ToR1C1(string A1Name)
		{
			string[] array = Regex.Split(A1Name, StringResolver.ak(194272752));
			if (array.Length == 2)
			{
				return StringResolver.ak(194272740) + array[1] + StringResolver.ak(194272668) + RangeName.GetColumnNumber(array[0]).ToString();
			}
			if (array.Length == 1 && char.IsDigit(array[0][0]))
			{
				return StringResolver.ak(194272740) + array[0];
			}
			if (array.Length == 1 && char.IsLetter(array[0][0]))
			{
				return StringResolver.ak(194272668) + RangeName.GetColumnNumber(array[0]).ToString();
			}
			throw new ApplicationException(StringResolver.ak(194272660) + A1Name);
		}
	}
}
