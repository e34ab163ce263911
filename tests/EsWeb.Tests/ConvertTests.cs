using System;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>A value as a database parameter takes it (ConvertHelper.GetNullableValue).</summary>
    public class ConvertTests
    {
        [Fact]
        public void AValueOfATypeNotListedGoesOnAsItIs()
        {
            Guid id = Guid.NewGuid();
            Assert.Equal(2.5, ConvertHelper.GetNullableValue(2.5));
            Assert.Equal(id, ConvertHelper.GetNullableValue(id));
        }
    }
}
