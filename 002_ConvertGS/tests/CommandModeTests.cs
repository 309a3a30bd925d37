/*
 * Runs the built ConvertGS.dll as a child dotnet process in command mode, passing a sample file,
 * an output folder and switches, then checks the exit code and which files were written. Each test
 * gets its own fresh temporary folder from NewDir, so outputs from different tests cannot collide.
 */
using System.Diagnostics;
using Xunit;

public class CommandModeTests
{
    static int Run(string file, string dir, params string[] sw)
    {
        var psi = new ProcessStartInfo("dotnet") { UseShellExecute = false };
        // Argument order is the dll, then the sample from the samples folder beside the test
        // binaries, then the output folder, then any switches; ArgumentList passes each as one
        // argument even when it contains spaces.
        foreach (var a in new[] { Path.Combine(AppContext.BaseDirectory, "ConvertGS.dll"),
                     Path.Combine(AppContext.BaseDirectory, "samples", file), dir }.Concat(sw))
            psi.ArgumentList.Add(a);
        using var p = Process.Start(psi)!;
        p.WaitForExit();
        return p.ExitCode;
    }

    static string NewDir() => Directory.CreateTempSubdirectory().FullName;

    [Fact]
    public void ResourceSwitchWritesSmetaRuFile()
    {
        var dir = NewDir();
        Assert.Equal(0, Run("grand.xml", dir, "-r"));
        Assert.True(File.Exists(Path.Combine(dir, "grand.xml(ресурсная).xml")));
    }

    [Fact]
    public void GrandSwitchConvertsSmetaRuFile()
    {
        var dir = NewDir();
        Assert.Equal(0, Run("smetaru.xml", dir, "-en"));
        Assert.True(File.Exists(Path.Combine(dir, "smetaru.xml")));
    }

    [Fact]
    public void ExistingOutputGetsNumberedName()
    {
        var dir = NewDir();
        // The run with no switch must produce the same name as -b, because the second run only
        // gets the _1 suffix if that name is already taken.
        Run("grand.xml", dir);
        Run("grand.xml", dir, "-b");
        Assert.True(File.Exists(Path.Combine(dir, "grand.xml(базисная).xml")));
        Assert.True(File.Exists(Path.Combine(dir, "grand.xml(базисная)_1.xml")));
    }

    [Fact]
    public void MissingOutputFolderGivesNonZeroExitCode()
    {
        Assert.NotEqual(0, Run("grand.xml", Path.Combine(NewDir(), "none"), "-r"));
    }
}
