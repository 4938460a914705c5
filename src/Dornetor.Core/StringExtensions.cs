/*
 * Extension methods on string that cut a value down to a maximum length and capitalise the first
 * non-whitespace character of each word while lowering the rest; both return null or empty input
 * unchanged.
 */
namespace Dornetor
{
	public static class StringExtensions
	{
		public static string Truncate(this string value, int maxLength)
		{
			if(string.IsNullOrEmpty(value)) 
			{ 
				return value; 
			}

			if(value.Length > maxLength)
			{
                return value.Substring(0, maxLength);
            }

			return value;
        }
		
		public static string ToProperCase(this string str)
		{
			if(string.IsNullOrEmpty(str))
			{
				return str;
			}

			var makeNextCharacterUpperCase = true;
			var result = new System.Text.StringBuilder(str);

			for(int i = 0; i < str.Length; i++)
			{
				var currentCharacter = result[i];

				// Whitespace re-arms the flag, so "hELLO wORLD" becomes "Hello World"; a leading
				// digit or symbol still clears the flag, so "1abc" stays "1abc".
				if(char.IsWhiteSpace(currentCharacter))
				{
					makeNextCharacterUpperCase = true;
				}
				else if(makeNextCharacterUpperCase)
				{
					if(char.IsLower(currentCharacter))
					{
						result[i] = char.ToUpper(currentCharacter);
					}

					makeNextCharacterUpperCase = false;
				}
				else if(char.IsUpper(currentCharacter))
				{
					result[i] = char.ToLower(currentCharacter);
				}
			}

			return result.ToString();
		}
	}
}
