/*
 * These string helpers truncate to a maximum length and extract the text between two markers.
 */
using System;

namespace GaldaTix.Utils
{
    public static class StringExtension
    {
        public static string EnsureMaxLength(this string s, int maxLength)
        {
            if (s == null || s.Length < maxLength)
                return s;
            return s.Substring(0, maxLength);
        }
        
        /// <summary>
        /// A missing left marker means the search starts at 0. For example, "a[b]c" with "[" and
        /// "]" gives "b". A missing right marker yields null.
        /// </summary>
        public static string ValueBetween(this string s, string leftBoundary, string rightBoundary)
        {
            int lb = s.IndexOf(leftBoundary);
            int start = lb < 0 ? 0 : lb + leftBoundary.Length;
            int rb = s.IndexOf(rightBoundary, start);
            if (rb < 0)
                return null;
            if (rb < lb)
                return null;
            return s.Substring(start, rb - start);
        }
    }
}
