/*
 * Tests for the installer: the embedded payload matches the built app next to the tests, the
 * form's button label follows the installed exe's timestamp, uninstall and shortcut helpers touch
 * only the expected files, and a running app can be closed. Each test works in its own temp
 * folder, except the last, which writes an ini into the shared output folder and starts a real
 * process, so the tests run one at a time.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class SetupTests
{
    /// <summary>
    /// The test output folder, holding the built app exe that the payload is compared with and the
    /// folder the app is started from.
    /// </summary>
    private static readonly string Here = AppContext.BaseDirectory;

    private static string NewFolder()
    {
        // A GUID per call keeps folders of different tests apart; nothing here deletes them
        // afterwards.
        string dir = Path.Combine(Path.GetTempPath(), "pcs-setup-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return dir;
    }

    private static object Member(object target, string name)
    {
        // Reads a private instance field by name; if the field is renamed, GetField returns null
        // and the test fails with a NullReferenceException.
        return target.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(target);
    }

    [Fact]
    public void The_payload_is_this_builds_PCSweeper_and_readme_with_the_build_time()
    {
        string dir = NewFolder();
        SetupPayload.ExtractAppExe(Path.Combine(dir, "PCSweeper.exe"));
        SetupPayload.ExtractReadme(Path.Combine(dir, "READMEFIRST.txt"));
        Assert.Equal(File.ReadAllBytes(Path.Combine(Here, "PCSweeper.exe")), File.ReadAllBytes(Path.Combine(dir, "PCSweeper.exe")));
        Assert.StartsWith("PC Sweeper", File.ReadAllText(Path.Combine(dir, "READMEFIRST.txt")));
        DateTime built = SetupPayload.GetPayloadBuildDateTimeUtc().Value;
        // The build time must lie within the last day, so the payload must come from a fresh
        // build.
        Assert.InRange(built, DateTime.UtcNow.AddDays(-1), DateTime.UtcNow);
        // The build number is the build time's digits from year down to minute, read as one long.
        Assert.Equal(long.Parse(built.ToString("yyyyMMddHHmm")), SetupPayload.GetPayloadBuildNumber());
    }

    [Fact]
    public void The_form_offers_Install_Reinstall_or_Update_by_the_installed_build()
    {
        string dir = NewFolder();
        using (SetupForm form = new SetupForm())
        {
            TextBox folder = (TextBox)Member(form, "_txtFolder");
            Button install = (Button)Member(form, "_btnInstall");
            Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), @"MIROVIO\PC Sweeper"), folder.Text);
            // Each assertion reads the label right after Text changes, so the label is recomputed
            // on every edit.
            folder.Text = dir;
            Assert.Equal("Install", install.Text);
            string exe = Path.Combine(dir, "PCSweeper.exe");
            SetupPayload.ExtractAppExe(exe);
            // Same write time as the payload build gives Reinstall; one minute older gives Update.
            File.SetLastWriteTimeUtc(exe, SetupPayload.GetPayloadBuildDateTimeUtc().Value);
            // The trailing separator both changes Text and shows such a path still finds the exe.
            folder.Text = dir + Path.DirectorySeparatorChar;
            Assert.Equal("Reinstall", install.Text);
            File.SetLastWriteTimeUtc(exe, SetupPayload.GetPayloadBuildDateTimeUtc().Value.AddMinutes(-1));
            folder.Text = dir;
            Assert.Equal("Update", install.Text);
        }
    }

    [Fact]
    public void Uninstall_removes_PC_Sweepers_files_and_keeps_the_rest()
    {
        string dir = NewFolder();
        foreach (string f in new[] { "PCSweeper.exe", "READMEFIRST.txt", "PCSweeper.ini", "PCSweeper_Build_42.txt", "mine.txt" })
            File.WriteAllText(Path.Combine(dir, f), "x");
        // With true, the exe, readme and build-numbered txt go, while the ini and the unrelated
        // file stay.
        UninstallHelper.RemoveInstalledFiles(dir, true);
        string[] left = Array.ConvertAll(Directory.GetFiles(dir), Path.GetFileName);
        Array.Sort(left, StringComparer.Ordinal);
        Assert.Equal(new[] { "PCSweeper.ini", "mine.txt" }, left);
        File.Delete(Path.Combine(dir, "mine.txt"));
        // With false the ini goes too, and the then-empty folder is removed.
        UninstallHelper.RemoveInstalledFiles(dir, false);
        Assert.False(Directory.Exists(dir));
    }

    [Fact]
    public void A_shortcut_points_at_the_installed_exe()
    {
        string dir = NewFolder();
        string lnk = Path.Combine(dir, "PC Sweeper.lnk");
        ShortcutHelper.CreateShortcut(lnk, Path.Combine(dir, "PCSweeper.exe"));
        Assert.Equal(new[] { "TargetPath=" + Path.Combine(dir, "PCSweeper.exe"), "WorkingDirectory=" + dir,
                             "Description=PC Sweeper v.1.0" }, File.ReadAllLines(lnk));
        ShortcutHelper.RemoveShortcut(lnk);
        Assert.False(File.Exists(lnk));
    }

    [Fact]
    public void A_running_PC_Sweeper_exits_on_the_exit_request_before_any_kill()
    {
        // Turning off the splash keeps it from holding up startup within the wait below.
        File.WriteAllLines(Path.Combine(Here, "PCSweeper.ini"), new[] { "[Settings]", "ShowSplashOnStartup=False" });
        // Through a shell, as a user starts it: Mono names a child of its own after the program it ran.
        using (Process app = Process.Start(new ProcessStartInfo("sh", "-c 'mono PCSweeper.exe & wait $!'") { UseShellExecute = false, WorkingDirectory = Here }))
        {
            Thread.Sleep(4000);
            Assert.True(RunningApp.IsRunning());
            Stopwatch sw = Stopwatch.StartNew();
            Assert.True(RunningApp.CloseIfRunning());
            // Closing has to finish within four seconds.
            Assert.InRange(sw.ElapsedMilliseconds, 0, 3999);
            Assert.True(app.WaitForExit(1000));
            // The shell waits on the app, so exit code 0 means the app itself exited cleanly.
            Assert.Equal(0, app.ExitCode);
        }
    }
}
