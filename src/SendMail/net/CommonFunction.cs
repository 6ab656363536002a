namespace jp.dip.rocketeer.Common
{
    public static class CommonFunction
    {
        /// <summary>True when the string is null or empty.</summary>
        public static bool IsStringNull(string value)
        {
            return string.IsNullOrEmpty(value);
        }
    }
}
