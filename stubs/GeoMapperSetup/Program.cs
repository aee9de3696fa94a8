// Stand-in for the GEOmapper setup exe that lies in a distributor's folder. With
// "/extract <dir>" it writes GeoMapper64Setup.msi, GeoMapper32Setup.msi and their version file
// Ver_GeoMapper_msi_<its own file version> into <dir>. The MSI files hold only a line of text.
using System;
using System.Diagnostics;
using System.IO;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2 || args[0] != "/extract") return 1;
        var dir = args[1];
        var version = FileVersionInfo.GetVersionInfo(typeof(Program).Assembly.Location).FileVersion;
        Directory.CreateDirectory(dir);
        foreach (var old in Directory.GetFiles(dir, "Ver_*")) File.Delete(old);
        foreach (var msi in new[] { "GeoMapper64Setup.msi", "GeoMapper32Setup.msi" })
            File.WriteAllText(Path.Combine(dir, msi), "GeoMapper " + version);
        File.WriteAllText(Path.Combine(dir, "Ver_GeoMapper_msi_" + version), version);
        return 0;
    }
}
