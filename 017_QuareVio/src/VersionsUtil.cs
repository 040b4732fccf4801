using System;
using System.Linq;
using QuareVio.Extensions;

namespace QuareVio
{
    /// <summary>
    /// Utility for comparing versions. They are assumed to be numeric with either period, underscore or asterisk delimiters.
    /// For example, 1.20.0.5 or 1_20_0_5 or 1*20*0*5
    /// </summary>
    public static class VersionsUtil
    {
        /// <summary>
        /// Compare the passed version to the current system version. If the current version uses a different number of
        /// sectors than expected, a mismatch error is thrown.
        /// </summary>
        /// <param name="currentVersion">Version the system is operating on</param>
        /// <param name="checkVersion">Version to check against the current version</param>
        /// <param name="numSectors">Number of sectors in the version</param>
        /// <param name="separator">Character to separate the version sectors</param>
        /// <returns><code>true</code> if the system version is newer or the same as check version, <code>false</code> otherwise</returns>
        /// <exception cref="NullReferenceException">Current version is missing</exception>
        /// <exception cref="ArgumentNullException">No version was passed for comparison</exception>
        /// <exception cref="FormatException">Version in incorrect format</exception>
        public static bool IsCompatibleWithVersion(string currentVersion, string checkVersion, int numSectors = 4, char separator = '.')
        {
            // Whitespace-only counts as missing, since IsEmpty uses IsNullOrWhiteSpace.
            if (currentVersion.IsEmpty())
            {
                throw new NullReferenceException("System version is not set and cannot be compared.");
            }

            if (checkVersion.IsEmpty())
            {
                throw new ArgumentNullException(nameof(checkVersion), "Cannot compare against an empty version");
            }

            // Split keeps empty entries, so "1..0.5" yields four sectors, and the empty one then
            // fails int.Parse.
            var currSectors = currentVersion.Split(new [] {separator});
            var chkSectors = checkVersion.Split(new [] {separator});

            // Both versions must have exactly numSectors parts. For example, "1.2.3" with the
            // default of 4 throws instead of being padded.
            if (currSectors.Length != numSectors)
            {
                throw new FormatException("The current system version is not in the correct format");
            }

            if (chkSectors.Length != numSectors)
            {
                throw new FormatException("The comparison version is not in the correct format");
            }

            var currVer = new int[numSectors];
            var chkVer = new int[numSectors];
            try
            {
                // int.Parse uses the current culture. A sector such as "x", or one past
                // int.MaxValue, lands in the catch below.
                currVer = currSectors.Select(int.Parse).ToArray();
                chkVer = chkSectors.Select(int.Parse).ToArray();
            }
            catch (Exception ex)
            {
                // Logged before the throw, so the parse failure appears in the console even if the
                // caller swallows the FormatException.
                ex.Log();
                throw new FormatException("One or both of the versions contain invalid characters.", ex);
            }

            var result = false;
            for (var i = 0; i < numSectors; i++)
            {
                var currSector = currVer[i];
                var chkSector = chkVer[i];
                if (currSector < chkSector)
                {
                    result = false;
                    break;
                }

                if (currSector > chkSector)
                {
                    result = true;
                    break;
                }

                // This is reached only when every sector so far was equal, so equal versions count
                // as compatible.
                if (i == numSectors - 1 && currSector == chkSector)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }
    }
}
