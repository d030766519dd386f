/*
 * Matches text against a regular expression that may carry a not@ prefix, which inverts the
 * result, and a nocase@ prefix, which ignores case. It also offers helpers that add or remove
 * those markers on pattern strings.
 */
using System;
using System.Text.RegularExpressions;

namespace Jalvaria.DBGhost.Common
{
	public class JalvariaRegex
	{
		public static bool IsMatch(string input, string pattern)
		{
			bool embeddedPattern = false;
			bool negativePattern = false, caseInsensitive = false, result = false;

			// Prefixes are peeled off in any order and letter case until none remains. For
			// example, "NoCase@not@^abc" tested against "ABCD" loses both prefixes, matches when
			// case is ignored, and so returns false.
			do
			{
				embeddedPattern = false;

				if (pattern.ToLowerInvariant().StartsWith("not@"))
				{
					pattern = pattern.Substring(4); 
					negativePattern = true;
					embeddedPattern = true;
				}

				if (pattern.ToLowerInvariant().StartsWith("nocase@"))
				{
					pattern = pattern.Substring(7); 
					caseInsensitive = true;
					embeddedPattern = true;
				}
			} while (embeddedPattern);

			if (caseInsensitive)
				result = Regex.IsMatch(input, pattern, RegexOptions.IgnoreCase);
			else
				result = Regex.IsMatch(input, pattern);

			if (negativePattern)
				return !result;
			else
				return result;

		}

		#region Pattern API

		/// <summary>
		/// Unlike IsMatch, these marker tests look anywhere in the pattern, not only at its start.
		/// </summary>
		public static bool IsPatternNegative(string pattern)
		{
			return pattern.ToLowerInvariant().Contains("not@");
		}


		public static string MakePatternNegative(string pattern)
		{
			if (!pattern.ToLowerInvariant().Contains("not@"))
				pattern = "not@" + pattern;

			return pattern;
		}

		/// <summary>
		/// Removes only the first occurrence, found ignoring case.
		/// </summary>
		public static string MakePatternPositive(string pattern)
		{
			if (pattern.ToLowerInvariant().Contains("not@"))
			{
				int notPosition = pattern.IndexOf("not@",0,StringComparison.InvariantCultureIgnoreCase);
				pattern = pattern.Remove(notPosition,4);
			}

			return pattern;
		}

		public static bool IsPatternCaseSensitive(string pattern)
		{
			return !pattern.ToLowerInvariant().Contains("nocase@");
		}

		public static string MakePatternCaseSensitive(string pattern)
		{
			if (pattern.ToLowerInvariant().Contains("nocase@"))
			{
				int pos = pattern.IndexOf("nocase@",0,StringComparison.InvariantCultureIgnoreCase);
				pattern = pattern.Remove(pos,7);
			}

			return pattern;
		}
		
		public static string MakePatternCaseInsensitive(string pattern)
		{
			if (!pattern.ToLowerInvariant().Contains("nocase@"))
				pattern = "nocase@" + pattern;

			return pattern;
		}

		public static string MakePatternNeutral(string pattern)
		{
			// Strips one not@ and one nocase@ marker, if present.
			return MakePatternCaseSensitive(MakePatternPositive(pattern));
		}
		#endregion
	}
}
