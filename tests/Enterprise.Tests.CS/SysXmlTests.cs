using Xunit;

public class SysXmlTests
{
    [Fact]
    public void Placeholder() { Assert.True(true); }
}
