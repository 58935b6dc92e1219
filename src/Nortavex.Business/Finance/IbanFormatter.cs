/*
 * Shows an IBAN in groups of four characters separated by single spaces, and strips the spaces
 * again with ClearFormat.
 */
using System;
using System.Text;
using Nortavex.Utils;

namespace Nortavex.Business.Finance
{
	public class IbanFormatter : IIbanFormatter
	{
		/// <summary>
		/// Existing spaces are dropped and a space follows every fourth kept character, so
		/// "CH9300762011623852957" becomes "CH93 0076 2011 6238 5295 7". TrimEnd removes the extra
		/// space left when the length is a multiple of four. Null or empty input throws.
		/// </summary>
		public string Format(string source)
		{
			if (source.IsEmpty())
			{
				throw new ArgumentNullException(nameof(source));
			}

			var result = new StringBuilder();
			var realLength = 0;

			for (var i = 0; i < source.Length; i++)
			{
				char symbol = source[i];
				if (symbol != ' ')
				{
					result.Append(symbol);
					realLength++;

					if (realLength % 4 == 0)
					{
						result.Append(' ');
					}
				}
			}

			return result.ToString().TrimEnd();
		}

		public string ClearFormat(string source)
		{
			return source.Replace(" ", "");
		}
	}
}
