/*
 * Extracts text from a string by finding a start marker and then either an end marker or a fixed
 * character count. Each overload returns null when a marker is missing or the span would be empty.
 * The ref overload also moves a caller-held cursor past the end marker, so repeated calls walk
 * successive matches and stop once the cursor becomes -1.
 */
using System;

namespace RentaTo
{
	/// <summary>
	/// Summary description for CommonUtil.
	/// </summary>
	public class CommonUtils
	{
		private CommonUtils(){}

        /// <summary>
        /// Returns position of the matching string and string in between of two matching strings.
        /// </summary>
        /// <param name="inStr"></param>
        /// <param name="match1"></param>
        /// <param name="match2"></param>
        /// <param name="fromPos">the first position will be '0'. </param>
        /// <returns></returns>
		public static string GetSubString(string inStr, string match1, string match2, ref int fromPos)
		{
			string retVal = null;
			if (match1 == null || match2 == null)
			{
				return retVal;
			}
			int pos1 = inStr.IndexOf(match1, fromPos);
			if (pos1 == -1)
			{
				fromPos = -1;
				return retVal;
			}
			pos1 += match1.Length;
			// The search for match2 starts right after match1. For inStr "a[xy]b" with match1 "["
			// and match2 "]", pos1 becomes 2 and pos2 is 4, so the result is "xy" and fromPos is
			// set to 5.
			int pos2 = inStr.IndexOf(match2, pos1, (inStr.Length - pos1));
			// An end marker directly after the start marker gives pos2 == pos1, which is treated
			// as no match: the result is null and fromPos is -1.
			if (pos2 > pos1)
			{
				retVal = inStr.Substring(pos1, pos2 - pos1);
				fromPos = pos2 + match2.Length;
			}
			else
			{
				fromPos = -1;
			}
				
			return retVal;
		}

		public static string GetSubString(string inStr, string match1, string match2)
		{
			String retVal = null;

			if (match1 == null || match2 == null)
			{
				return retVal;
			}

			int pos1 = inStr.IndexOf(match1);
			if (pos1 == -1)
			{
				return retVal;
			}
			pos1 += match1.Length;
			int pos2 = inStr.IndexOf(match2, pos1, (inStr.Length - pos1));
			if (pos2 > pos1)
				retVal = inStr.Substring(pos1, pos2 - pos1);

			return retVal;
		}
		public static string GetSubString(string inStr, string match1, int len)
		{
			String retVal = null;
			if (match1 == null || len < 1)
			{
				return retVal;
			}
			int pos1 = inStr.IndexOf(match1);
			if (pos1 == -1)
			{
				return retVal;
			}
			pos1 += match1.Length;
			int pos2 = pos1 + len;
			// len is clamped to the remaining text, so a count past the end returns whatever
			// follows match1.
			if (pos2 > inStr.Length)
				pos2 = inStr.Length;
			if (pos2 > pos1)
				retVal = inStr.Substring(pos1, pos2 - pos1);
			
			return retVal;
		}

	}
}
