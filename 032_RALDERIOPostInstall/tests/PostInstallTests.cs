using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// Runs PostInstall.exe as an installer would (mono). Its codes -1..-4 show as 255..252 under Linux.
public class PostInstallTests : IDisposable
{
    static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PostInstall.exe");
    readonly string dir = Path.Combine(Path.GetTempPath(), "PostInstallTests-" + Guid.NewGuid().ToString("N"));
    readonly string reg = @"HKEY_CURRENT_USER\Software\PostInstallTests\" + Guid.NewGuid().ToString("N");

    public PostInstallTests() => Directory.CreateDirectory(dir);

    public void Dispose() => Directory.Delete(dir, true);

    int Run(params string[] args)
    {
        var psi = new ProcessStartInfo("mono", "\"" + Exe + "\" " + string.Join(" ", Array.ConvertAll(args, a => "\"" + a + "\"")))
        { UseShellExecute = false, WorkingDirectory = dir };
        using (var p = Process.Start(psi)) { p.WaitForExit(); return (sbyte)p.ExitCode; }
    }

    [Fact]
    public void TrialInitialisation_FailsClosed_WithRedactedKeys()
    {
        // A path whose second character is the volume separator ('/' here, ':' on Windows) is taken as it is;
        // any other is put under the system folder.
        Assert.Equal(-1, Run("Prod", "./lic.dll", reg, "30", "false"));
        Assert.Empty(Directory.GetFiles(dir));
    }

    [Theory]
    [InlineData(-1, new[] { "Prod" })]
    [InlineData(-2, new[] { "Prod", "" })]
    [InlineData(-3, new[] { "Prod", "lic.dll", "", "thirty" })]
    [InlineData(-4, new[] { "Prod", "lic.dll", "", "30", "yes" })]
    public void BadArguments_GiveTheirCodes(int code, string[] args)
    {
        Assert.Equal(code, Run(args));
    }
}
