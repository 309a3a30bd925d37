using System.Diagnostics;
using Xunit;

public class CommandModeTests
{
    static (int code, string dir) Run(string file, string sw)
    {
        var dir = Directory.CreateTempSubdirectory().FullName;
        var psi = new ProcessStartInfo("dotnet") { UseShellExecute = false };
        foreach (var a in new[] { Path.Combine(AppContext.BaseDirectory, "ConvertGS.dll"),
                     Path.Combine(AppContext.BaseDirectory, "samples", file), dir, sw })
            psi.ArgumentList.Add(a);
        using var p = Process.Start(psi)!;
        p.WaitForExit();
        return (p.ExitCode, dir);
    }

    [Fact]
    public void ResourceSwitchWritesSmetaRuFile()
    {
        var (code, dir) = Run("grand.xml", "-r");
        Assert.Equal(0, code);
        Assert.Contains(Directory.GetFiles(dir), f => f.EndsWith("(ресурсная).xml"));
    }
}
