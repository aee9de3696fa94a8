// Stand-in for the Windows Script Host object WScript.Shell, which is COM and not here.
// CreateObject("WScript.Shell") finds this class by its ProgId when this assembly lies in the
// program's folder. CreateShortcut gives a shortcut whose Save writes the shortcut file with its
// target inside (as text, not in the Windows .lnk format).
using System.IO;
using System.Runtime.InteropServices;

[ProgId("WScript.Shell"), ComVisible(true)]
public class WshShell
{
    public WshShortcut CreateShortcut(string pathLink) => new WshShortcut(pathLink);
}

[ComVisible(true)]
public class WshShortcut
{
    public WshShortcut(string fullName) { FullName = fullName; }

    public string FullName { get; }
    public string TargetPath { get; set; }

    public void Save() => File.WriteAllText(FullName, TargetPath);
}
