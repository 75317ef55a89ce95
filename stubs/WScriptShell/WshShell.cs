// Stand-in for the Windows Script Host's WScript.Shell object, for PC Sweeper and its Setup under
// Mono, where there is no COM: Visual Basic's CreateObject("WScript.Shell") finds this class by its
// ProgId in the program's folder. A shortcut's Save writes the .lnk file as plain text holding its
// TargetPath, WorkingDirectory and Description, one "Name=value" line each.
using System.IO;
using System.Runtime.InteropServices;

[ProgId("WScript.Shell")]
public class WshShell
{
    public WshShortcut CreateShortcut(string path)
    {
        return new WshShortcut(path);
    }
}

public class WshShortcut
{
    private readonly string _path;

    public WshShortcut(string path)
    {
        _path = path;
    }

    public string TargetPath { get; set; } = "";
    public string WorkingDirectory { get; set; } = "";
    public string Description { get; set; } = "";

    public void Save()
    {
        File.WriteAllLines(_path, new[] {
            "TargetPath=" + TargetPath, "WorkingDirectory=" + WorkingDirectory, "Description=" + Description });
    }
}
