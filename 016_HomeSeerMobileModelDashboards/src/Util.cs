namespace HomeSeerUtil.Util
{
    public static class StringExtensions
    {
        /// <summary>
        /// True for null and for the empty string.
        /// </summary>
        public static bool IsEmpty(this string value) => string.IsNullOrEmpty(value);
    }
}
