/*
 * Static helpers for case-insensitive ordinal comparison, for wrapping text in single-quote,
 * double-quote or square-bracket delimiters with the closing delimiter doubled inside, and for
 * turning underscore-separated upper-case names into title case.
 */
using System;
using System.Collections.Generic;

namespace Dornetor
{
	public static class StringUtils
	{
		public static bool EqualsIgnoreCase(string str1, string str2)
		{
			return string.Equals(str1, str2, StringComparison.OrdinalIgnoreCase);
		}

		public static string Quote(string str)
		{
			if (str == null)
			{
				return null;
			}

			return "'" + str.Replace("'", "''") + "'";
		}

		public static string DoubleQuote(string str)
		{
			if (str == null)
			{
				return null;
			}

			return "\"" + str.Replace("\"", "\"\"") + "\"";
		}

		public static string SquareQuote(string str)
		{
			if (str == null)
			{
				return null;
			}

			// Only the closing bracket is doubled, so "a]b" becomes "[a]]b]".
			return "[" + str.Replace("]", "]]") + "]";
		}
		
		public static string ScreamingSnakeCaseToTitleCase(string str, List<string> wordsToKeepUpperCase = null)
		{
			if(wordsToKeepUpperCase == null)
			{
				return System.Globalization.CultureInfo.CurrentCulture.TextInfo
					.ToTitleCase(str.Replace("_", " ").ToLower());
			}

			// Listed words are matched case-sensitively and left as they are; ToTitleCase does not
			// change all-caps words, so with ["ID"] the name "USER_ID" becomes "User ID".
			var words = str.Split('_');
			for(int i = 0; i < words.Length; i++)
			{
				if(!wordsToKeepUpperCase.Contains(words[i]))
				{
					words[i] = words[i].ToLower();
				}
			}
			return System.Globalization.CultureInfo.CurrentCulture.TextInfo
				.ToTitleCase(string.Join(" ", words));
		}
	}
}
