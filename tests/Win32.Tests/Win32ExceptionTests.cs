/*
 * Checks that Win32Exception keeps its LastError.Code, and that the enum uses the Windows error
 * numbers: 5, 2 and 1460.
 */
using System;
using Win32;
using Xunit;

public class Win32ExceptionTests
{
    [Fact]
    public void CallerBranchesOnTheWindowsErrorCode()
    {
        Exception e = new Win32Exception((LastError.Code)5, "denied");
        var w = Assert.IsType<Win32Exception>(e);
        Assert.Equal(LastError.Code.AccessDenied, w.Code);
        Assert.Equal(2, (int)LastError.Code.FileNotFound);
        Assert.Equal(1460, (int)LastError.Code.Timeout);
    }
}
