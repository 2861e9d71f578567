using System;
using pelrito;
using Xunit;

// 010's internal pelritoUtils: the rules its callers rest on.
public class PelritoUtilsTests
{
    [Fact]
    public void StandardDateSeparatesTheTimeFromTheDate()
    {
        var d = new DateTime(2024, 2, 1, 13, 45, 6);
        Assert.Equal(d.ToString("dd/MM/yyyy") + " 13:45:06", pelritoUtils.StandardDate(d, true));
        Assert.Equal(d.ToString("dd/MM/yyyy"), pelritoUtils.StandardDate(d, false));
    }
}
