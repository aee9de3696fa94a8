// Stand-in for GEOmapper itself (GeoMapper.exe, the program that GEOmapper Start launches).
// It writes the arguments it got into GeoMapper.log beside itself, appends a line to a project
// file (.geodb3) it was given, so that the save-back can be seen, and exits. Its file version
// stands for the installed GEOmapper version.
using System;
using System.IO;

static class Program
{
    static void Main(string[] args)
    {
        var dir = Path.GetDirectoryName(typeof(Program).Assembly.Location);
        File.AppendAllText(Path.Combine(dir, "GeoMapper.log"), string.Join(" ", args) + Environment.NewLine);
        if (args.Length > 0 && Path.GetExtension(args[0]).ToLower() == ".geodb3" && File.Exists(args[0]))
            File.AppendAllText(args[0], "GEOmapper: bearbeitet " + DateTime.Now + Environment.NewLine);
    }
}
