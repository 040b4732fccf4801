using System;
using QuareVio;
using Xunit;

namespace QuareVio.Tests
{
    public class VersionsUtilTests
    {
        [Fact]
        public void HigherOrEqualSystemVersionIsCompatible()
        {
            Assert.True(VersionsUtil.IsCompatibleWithVersion("3.0.0.500", "3.0.0.435"));
            Assert.True(VersionsUtil.IsCompatibleWithVersion("3.0.0.435", "3.0.0.435"));
            Assert.False(VersionsUtil.IsCompatibleWithVersion("3.0.0.400", "3.0.0.435"));
        }
    }
}
