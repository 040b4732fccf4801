using System;
using QuareVio;
using Xunit;

namespace QuareVio.Tests
{
    public class VersionsUtilTests
    {
        [Theory]
        [InlineData("3.0.0.500", "3.0.0.435", true)]
        [InlineData("3.0.0.435", "3.0.0.435", true)]
        [InlineData("3.0.0.400", "3.0.0.435", false)]
        public void ComparesSectorBySector(string current, string check, bool compatible)
        {
            Assert.Equal(compatible, VersionsUtil.IsCompatibleWithVersion(current, check));
        }

        [Fact]
        public void ThrowsOnMissingOrMalformedVersions()
        {
            Assert.Throws<NullReferenceException>(() => VersionsUtil.IsCompatibleWithVersion(" ", "3.0.0.1"));
            Assert.Throws<ArgumentNullException>(() => VersionsUtil.IsCompatibleWithVersion("3.0.0.1", ""));
            Assert.Throws<FormatException>(() => VersionsUtil.IsCompatibleWithVersion("3.0.1", "3.0.0.1"));
            Assert.Throws<FormatException>(() => VersionsUtil.IsCompatibleWithVersion("3.0.0.1", "3.0.0.1.2"));
            Assert.Throws<FormatException>(() => VersionsUtil.IsCompatibleWithVersion("3.0.x.1", "3.0.0.1"));
        }
    }
}
