using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Xunit;

// Runs PostUnInstall.exe as a user would (mono, MONO_IOMAP=all) in a fresh temporary working
// directory: there its fixed path C:\Users\Public\... maps to ./C:/Users/Public/..., so the tests
// only touch the sample files they create.
public class PostUnInstallTests : IDisposable
{
    static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PostUnInstall.exe");
    readonly string dir = Path.Combine(Path.GetTempPath(), "PostUnInstallTests-" + Guid.NewGuid().ToString("N"));
    string Ralderio => Path.Combine(dir, "C:", "Users", "Public", "Documents", "RaldeRio");
    string Xml => Path.Combine(Ralderio, "ApplicationsManager", "ApplicationsManager.xml");

    public PostUnInstallTests()
    {
        Directory.CreateDirectory(Path.Combine(Ralderio, "ApplicationsManager"));
        Directory.CreateDirectory(Path.Combine(Ralderio, "Handbuch"));
    }

    public void Dispose() => Directory.Delete(dir, true);

    int Run(string products, string product)
    {
        File.WriteAllText(Xml, "<?xml version=\"1.0\"?><VelvaTroApps>" + products + "</VelvaTroApps>");
        var psi = new ProcessStartInfo("mono", "\"" + Exe + "\" \"" + product + "\"")
        { WorkingDirectory = dir, UseShellExecute = false };
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (var p = Process.Start(psi)) { p.WaitForExit(); return p.ExitCode; }
    }

    [Fact]
    public void RemovesNamedProductAndKeepsOthers()
    {
        Assert.Equal(0, Run("<App ProductName=\"Alpha\"/><App ProductName=\"Beta\"/>", "Alpha"));
        string xml = File.ReadAllText(Xml);
        Assert.DoesNotContain("Alpha", xml);
        Assert.Contains("ProductName=\"Beta\"", xml);
    }

    [Fact]
    public void NameMatchIsCaseSensitive()
    {
        Assert.Equal(0, Run("<App ProductName=\"Alpha\"/>", "alpha"));
        Assert.Contains("Alpha", File.ReadAllText(Xml));
    }

    [Fact]
    public void EmptyListDeletesApplicationsManagerAndHandbuchFolders()
    {
        Assert.Equal(0, Run("<App ProductName=\"Alpha\"/>", "Alpha"));
        Assert.False(Directory.Exists(Path.Combine(Ralderio, "ApplicationsManager")));
        Assert.False(Directory.Exists(Path.Combine(Ralderio, "Handbuch")));
    }

    [Fact]
    public void MissingArgumentReturnsMinusOne()
    {
        MethodInfo main = Assembly.LoadFrom(Exe).GetType("PostUnInstall.Program")
            .GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
        Assert.Equal(-1, main.Invoke(null, new object[] { new string[0] }));
    }
}
