using System;

namespace QuareVio.Extensions
{
    /// <summary>
    /// Some useful string extensions
    /// </summary>
    public static class StringExt
    {

        /// <summary>
        /// Determine if the input has non whitespace characters in it
        /// </summary>
        /// <param name="input">String to check</param>
        /// <returns><code>true</code> if the string is empty or whitespace, <code>false</code> otherwise</returns>
        public static bool IsEmpty(this string input)
        {
            // A null input returns true, so this is safe to call on a null reference.
            return string.IsNullOrWhiteSpace(input);
        }

        /// <summary>
        /// Determine if the input has non whitespace characters in it
        /// </summary>
        /// <param name="input">String to check</param>
        /// <returns><code>false</code> if the string is empty or whitespace, <code>true</code> otherwise</returns>
        public static bool IsNotEmpty(this string input)
        {
            return !string.IsNullOrWhiteSpace(input);
        }

        /// <summary>
        /// Determines if the input contains the value. This is case
        /// insensitive.
        /// </summary>
        /// <param name="input">String to check</param>
        /// <param name="value">Value to check</param>
        /// <returns><code>true</code> if the string contains the value, <code>false</code> otherwise</returns>
        public static bool CaseInsensitiveContains(this string input, string value)
        {
            // ToUpper is culture-sensitive, so results can differ by locale. A null input or value
            // throws NullReferenceException.
            return input.ToUpper().Contains(value.ToUpper());
        }
    }
}
