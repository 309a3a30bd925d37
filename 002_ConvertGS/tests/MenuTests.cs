/*
 * Drives the interactive menu by sending key presses to a pseudo-terminal and polling the Test
 * folder under the test binaries for the files each step should create or remove. The steps must
 * stay in order: load a sample with 1, convert with 2, delete with 9, exit with 0.
 */
using System.Diagnostics;
using Xunit;

public class MenuTests
{
    static readonly string Work = Path.Combine(AppContext.BaseDirectory, "Test");

    static void WaitUntil(Func<bool> done)
    {
        // Polls up to 300 times at 100 ms (about 30 s), then asserts once more so a timeout fails
        // the test.
        for (var i = 0; i < 300 && !done(); i++) Thread.Sleep(100);
        Assert.True(done());
    }

    [Fact]
    public void MenuLoadsConvertsAndDeletesFiles()
    {
        // Removes leftovers so files from an earlier run cannot satisfy the waits.
        if (Directory.Exists(Work)) Directory.Delete(Work, true);
        // the menu reads keys, so it runs in a pseudo-terminal
        var psi = new ProcessStartInfo("script", ["-qec", $"dotnet \"{Path.Combine(AppContext.BaseDirectory, "ConvertGS.dll")}\"", "/dev/null"])
        { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
        using var p = Process.Start(psi)!;
        p.BeginOutputReadLine();
        // The 1.5 s pause before each write gives the menu time to reach its next prompt.
        void Keys(string s) { Thread.Sleep(1500); p.StandardInput.Write(s); p.StandardInput.Flush(); }

        Keys("1");
        Keys($"\"{Path.Combine(AppContext.BaseDirectory, "samples", "grand.xml")}\"\r");
        WaitUntil(() => File.Exists(Path.Combine(Work, "grand.xml")));
        Keys("2");
        WaitUntil(() => File.Exists(Path.Combine(Work, "Result", "grand.xml(базисная).xml")));
        Keys("x");
        Keys("9");
        WaitUntil(() => !File.Exists(Path.Combine(Work, "grand.xml")));
        Keys("x");
        Keys("0");
        Assert.True(p.WaitForExit(30000));
    }
}
