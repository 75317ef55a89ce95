/*
 * Runs a Windows Forms setup dialog that installs, updates, repairs or removes one app whose files
 * are embedded as resources in this executable. SetupForm drives everything: whenever the folder
 * text changes, RefreshDetection looks for an existing EXE and compares its last-write time with
 * the packaged build number to choose between Install, Update and Reinstall. Install and Uninstall
 * both call RunningApp.CloseIfRunning first, which broadcasts a registered exit message and kills
 * the process only if it is still there after a wait. Install then writes the EXE and readme from
 * SetupPayload, stamps the EXE with the build time and creates or removes shortcuts through
 * ShortcutHelper. Uninstall deletes only a fixed list of files through UninstallHelper.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;

static class Program
{
    /// <summary>
    /// Windows Forms and the COM shell object used for shortcuts both need a single-threaded
    /// apartment on the UI thread.
    /// </summary>
    [STAThread]
    static void Main()
    {
        // Must run before any control is created so the dialog draws with the system's visual
        // styles.
        Application.EnableVisualStyles();
        Application.Run(new SetupForm());
    }
}

static class SetupPayload
{
    /// <summary>
    /// Loads a whole resource into memory, and a missing name throws InvalidOperationException. The
    /// extraction methods let that exception reach their callers, while the icon and build-number
    /// readers turn it into a fallback value.
    /// </summary>
    private static byte[] ReadResourceBytes(string resourceName)
    {
        using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
        {
            if (stream == null) throw new InvalidOperationException("Embedded resource not found: " + resourceName);
            byte[] buf = new byte[stream.Length];
            stream.Read(buf, 0, buf.Length);
            return buf;
        }
    }

    /// <summary>
    /// Overwrites any existing file at destPath; OnInstall retries this call while the old EXE is
    /// still locked.
    /// </summary>
    public static void ExtractAppExe(string destPath)
    {
        File.WriteAllBytes(destPath, ReadResourceBytes("PCSweeperPayload.exe"));
    }

    public static void ExtractReadme(string destPath)
    {
        File.WriteAllBytes(destPath, ReadResourceBytes("ReadmePayload.txt"));
    }

    /// <summary>
    /// Returns null instead of throwing when the icon is missing or unreadable, so BuildUI just
    /// skips the window and header icons; the Icon constructor picks the image closest to the
    /// requested size.
    /// </summary>
    public static Icon LoadAppIcon(int size = 32)
    {
        try
        {
            using (MemoryStream ms = new MemoryStream(ReadResourceBytes("SetupIconPayload.ico")))
                return new Icon(ms, size, size);
        }
        catch { return null; }
    }

    /// <summary>
    /// The build number PCSweeper.exe was packaged at, e.g. "202605301424" (yyyyMMddHHmm).
    /// </summary>
    public static string GetPayloadBuildNumberText()
    {
        // Any failure, such as a missing resource, yields an empty result, which both parsers
        // below reject.
        try { return Encoding.UTF8.GetString(ReadResourceBytes("PayloadBuildNumber.txt")).Trim(); }
        catch { return ""; }
    }

    /// <summary>
    /// Returns 0 when the text is missing or not a whole number; RefreshDetection treats 0 as
    /// unknown and then never offers Update.
    /// </summary>
    public static long GetPayloadBuildNumber()
    {
        long v;
        return long.TryParse(GetPayloadBuildNumberText(), out v) ? v : 0;
    }

    /// <summary>
    /// The payload build number as a UTC DateTime, so the extracted EXE can be stamped with the build time.
    /// </summary>
    public static DateTime? GetPayloadBuildDateTimeUtc()
    {
        string s = GetPayloadBuildNumberText();
        DateTime parsed;
        // The exact twelve-digit pattern is required, so any other text returns null and the EXE
        // keeps the time it was written.
        if (DateTime.TryParseExact(s, "yyyyMMddHHmm",
                System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out parsed))
            return DateTime.SpecifyKind(parsed, DateTimeKind.Utc);
        return null;
    }
}

static class ShortcutHelper
{
    /// <summary>
    /// Both shortcut paths are fixed per user, so install and uninstall manage the same .lnk files
    /// whatever install folder was chosen.
    /// </summary>
    public static string DesktopShortcutPath()
    {
        return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "PC Sweeper.lnk");
    }

    public static string StartupShortcutPath()
    {
        return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "PC Sweeper.lnk");
    }

    public static void CreateShortcut(string lnkPath, string targetExePath)
    {
        // Late-binds the Windows Script Host shell COM object, and the dynamic calls below resolve
        // at run time. A failure here surfaces as an exception in OnInstall's error handler.
        dynamic shell = Microsoft.VisualBasic.Interaction.CreateObject("WScript.Shell");
        dynamic shortcut = shell.CreateShortcut(lnkPath);
        shortcut.TargetPath = targetExePath;
        shortcut.WorkingDirectory = Path.GetDirectoryName(targetExePath);
        shortcut.Description = "PC Sweeper v.1.0";
        shortcut.Save();
    }

    /// <summary>
    /// A missing shortcut is ignored, so removal is harmless when the option was never used.
    /// </summary>
    public static void RemoveShortcut(string lnkPath)
    {
        if (File.Exists(lnkPath)) File.Delete(lnkPath);
    }
}

static class RunningApp
{
    /// <summary>
    /// RegisterWindowMessage returns the same id in every process that registers this exact string,
    /// so a window recognises the broadcast only if it registered the identical text.
    /// </summary>
    public const string ExitRequestName = "PCSweeper_BraviFen_2026_ExitRequest";

    [DllImport("user32.dll", CharSet = CharSet.Unicode)]
    private static extern uint RegisterWindowMessage(string lpString);
    [DllImport("user32.dll", EntryPoint = "PostMessageW", SetLastError = true)]
    private static extern bool PostMessage(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam);

    /// <summary>
    /// The Win32 broadcast handle: a message posted to it goes to every top-level window.
    /// </summary>
    private static readonly IntPtr HWND_BROADCAST = new IntPtr(0xffff);

    public static bool IsRunning()
    {
        // Matches by process name without the .exe extension; if enumeration fails, the app is
        // reported as not running.
        try { return Process.GetProcessesByName("PCSweeper").Length > 0; }
        catch { return false; }
    }

    /// <summary>
    /// Polls every 150 ms until no such process remains or timeoutMs elapses. A last check after
    /// the loop makes a process that exits during the final sleep still count as gone.
    /// </summary>
    private static bool WaitUntilGone(int timeoutMs)
    {
        Stopwatch sw = Stopwatch.StartNew();
        do
        {
            if (!IsRunning()) return true;
            Thread.Sleep(150);
        }
        while (sw.ElapsedMilliseconds < timeoutMs);
        return !IsRunning();
    }

    /// <summary>
    /// Asks PC Sweeper to exit, and if it does not exit within a few seconds, forcibly terminates it.
    /// Returns true if nothing is running afterwards.
    /// </summary>
    public static bool CloseIfRunning()
    {
        if (!IsRunning()) return true;
        try
        {
            // A zero id means registration failed; then nothing is posted and the code goes
            // straight to waiting.
            uint nativeMsg = RegisterWindowMessage(ExitRequestName);
            if (nativeMsg != 0)
                PostMessage(HWND_BROADCAST, nativeMsg, IntPtr.Zero, IntPtr.Zero);
        }
        catch { }
        if (WaitUntilGone(4000)) return true;
        // Did not respond to the exit request - force it.
        try
        {
            foreach (Process p in Process.GetProcessesByName("PCSweeper"))
            {
                // Each kill waits up to three seconds; errors from a process that already exited
                // or cannot be killed are ignored, and the final poll decides the result.
                try { p.Kill(); p.WaitForExit(3000); }
                catch { }
            }
        }
        catch { }
        // Returns false only if a process with that name is still present three seconds after the
        // kill attempts; callers then abort.
        return WaitUntilGone(3000);
    }

    public static void ShowCouldNotClose()
    {
        ErrorDialog.Display("PC Sweeper Setup",
            "PC Sweeper is running and Setup could not close it." + Environment.NewLine + Environment.NewLine +
            "Please right-click its tray icon and choose Exit, then try again.", "", false);
    }
}

static class UninstallHelper
{
    /// <summary>
    /// A missing folder is a no-op. A failed file delete throws to the caller before any later file
    /// is touched.
    /// </summary>
    public static void RemoveInstalledFiles(string folder, bool keepSettings)
    {
        if (!Directory.Exists(folder)) return;
        // Only remove files this app put there - never touch anything else already in the folder.
        List<string> files = new List<string>(new string[] {
            "PCSweeper.exe", "READMEFIRST.txt", "PCSweeper.ico", "PCSweeper_debug.log"
        });
        // With keepSettings true the ini survives, which also keeps the folder itself from being
        // deleted below.
        if (!keepSettings) files.Add("PCSweeper.ini");
        foreach (string f in files)
        {
            string path = Path.Combine(folder, f);
            if (File.Exists(path)) File.Delete(path);
        }
        // Build marker files, e.g. PCSweeper_Build_*.txt
        string[] markers = Directory.GetFiles(folder, "PCSweeper_Build_*.txt");
        foreach (string m in markers) File.Delete(m);

        // Remove the folder itself only if it is now empty.
        try
        {
            // Any leftover entry, such as a kept settings file or unrelated files, leaves the
            // folder in place; errors here are swallowed because the app's own files are already
            // gone by this point.
            if (Directory.GetFileSystemEntries(folder).Length == 0)
                Directory.Delete(folder);
        }
        catch { }
    }
}

class SetupForm : Form
{
    private readonly string DefaultInstallDir;
    private TextBox _txtFolder;
    private Button _btnBrowse;
    private CheckBox _chkDesktop;
    private CheckBox _chkStartup;
    private CheckBox _chkLaunch;
    private CheckBox _chkKeepSettings;
    private Label _lblStatus;
    private Button _btnInstall;
    private Button _btnUninstall;
    private Button _btnCancel;
    /// <summary>
    /// Null before the first check, so the first RefreshDetection always counts as a transition and
    /// sets the shortcut checkboxes.
    /// </summary>
    private bool? _installDetected;

    public SetupForm()
    {
        DefaultInstallDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
            @"MIROVIO\PC Sweeper");
        // BuildUI must run first because RefreshDetection reads and updates the controls it
        // creates.
        BuildUI();
        _txtFolder.Text = DefaultInstallDir;
        RefreshDetection();
    }

    private void BuildUI()
    {
        Text = "PC Sweeper Setup";
        FormBorderStyle = FormBorderStyle.FixedDialog;
        MaximizeBox = false;
        MinimizeBox = false;
        StartPosition = FormStartPosition.CenterScreen;
        ClientSize = new Size(460, 376);
        Font = new Font("Segoe UI", 9.5F);

        Icon appIcon = SetupPayload.LoadAppIcon(32);
        if (appIcon != null) Icon = appIcon;

        // y is the running top edge; each section adds its height plus spacing so the controls
        // stack down the dialog.
        int margin = 18, y = 16;

        // Header: icon + title + subtitle
        const int headerIconSize = 48;
        int headerTextLeft = margin;
        Icon headerIcon = SetupPayload.LoadAppIcon(headerIconSize);
        if (headerIcon != null)
        {
            Controls.Add(new PictureBox {
                Image = headerIcon.ToBitmap(), SizeMode = PictureBoxSizeMode.Zoom,
                Left = margin, Top = y, Width = headerIconSize, Height = headerIconSize,
                BackColor = Color.Transparent
            });
            // With the icon the text starts at 18 + 48 + 14 = 80, so headerTextWidth is 460 - 18 -
            // 80 = 362; without the icon the text starts at 18 and is 424 wide.
            headerTextLeft = margin + headerIconSize + 14;
        }
        int headerTextWidth = ClientSize.Width - margin - headerTextLeft;

        Controls.Add(new Label {
            Text = "PC Sweeper Setup",
            Font = new Font("Segoe UI", 13F, FontStyle.Bold),
            Left = headerTextLeft, Top = y, Width = headerTextWidth, Height = 24, TextAlign = ContentAlignment.MiddleLeft
        });
        Controls.Add(new Label {
            Text = "Clears the clipboard and empties the Recycle Bin on a schedule, and cleans dirty clipboard text on demand.",
            ForeColor = Color.Gray,
            Font = new Font("Segoe UI", 8.5F, FontStyle.Italic),
            Left = headerTextLeft, Top = y + 26, Width = headerTextWidth, Height = 36, TextAlign = ContentAlignment.TopLeft
        });
        y += 66;
        Controls.Add(new Label { BackColor = Color.FromArgb(220, 220, 225), Left = margin, Top = y, Width = ClientSize.Width - margin * 2, Height = 1 });
        y += 14;

        // Folder
        Controls.Add(new Label { Text = "Install folder:", Left = margin, Top = y, Width = 420, AutoSize = false, Height = 18 });
        y += 22;
        _txtFolder = new TextBox { Left = margin, Top = y, Width = 330, Height = 24 };
        Controls.Add(_txtFolder);
        // Each edit re-runs detection, so the status, button caption and Uninstall visibility
        // always describe the folder currently typed.
        _txtFolder.TextChanged += delegate { RefreshDetection(); };
        _btnBrowse = new Button { Text = "Browse...", Left = margin + 336, Top = y - 1, Width = 90, Height = 24 };
        _btnBrowse.Click += OnBrowse;
        Controls.Add(_btnBrowse);
        y += 36;

        _lblStatus = new Label { Left = margin, Top = y, Width = 420, Height = 36, ForeColor = Color.FromArgb(150, 90, 0), Text = "" };
        Controls.Add(_lblStatus);
        y += 42;

        // Options
        _chkDesktop = new CheckBox { Text = "Create a Desktop shortcut", Left = margin, Top = y, Width = 400, Checked = true };
        Controls.Add(_chkDesktop);
        y += 28;
        _chkStartup = new CheckBox { Text = "Run PC Sweeper at Windows startup", Left = margin, Top = y, Width = 400, Checked = false };
        Controls.Add(_chkStartup);
        y += 28;
        _chkLaunch = new CheckBox { Text = "Launch PC Sweeper now", Left = margin, Top = y, Width = 400, Checked = true };
        Controls.Add(_chkLaunch);
        y += 28;
        // Hidden until an install is detected, because the setting matters only for Uninstall.
        _chkKeepSettings = new CheckBox { Text = "Keep my settings file (PCSweeper.ini)", Left = margin, Top = y, Width = 400, Checked = true, Visible = false };
        Controls.Add(_chkKeepSettings);
        y += 34;

        // Buttons
        int btnW = 110, btnH = 30;
        // Buttons are placed right to left from Cancel: Cancel at x = 460 - 18 - 110 = 332,
        // Uninstall at 212 and Install at 92, all at y = 376 - 44 = 332.
        _btnCancel = new Button { Text = "Cancel", Width = btnW, Height = btnH, Left = ClientSize.Width - margin - btnW, Top = ClientSize.Height - 44 };
        _btnCancel.Click += delegate { Close(); };
        Controls.Add(_btnCancel);

        // Starts hidden but keeps its slot, so Install does not move when Uninstall appears.
        _btnUninstall = new Button { Text = "Uninstall", Width = btnW, Height = btnH, Left = _btnCancel.Left - btnW - 10, Top = _btnCancel.Top, Visible = false };
        _btnUninstall.Click += OnUninstall;
        Controls.Add(_btnUninstall);

        _btnInstall = new Button { Text = "Install", Width = btnW, Height = btnH, Left = _btnUninstall.Left - btnW - 10, Top = _btnCancel.Top };
        _btnInstall.Click += OnInstall;
        Controls.Add(_btnInstall);

        CancelButton = _btnCancel;
    }

    private string TargetExePath()
    {
        return Path.Combine(_txtFolder.Text.Trim(), "PCSweeper.exe");
    }

    private void OnBrowse(object sender, EventArgs e)
    {
        using (FolderBrowserDialog dlg = new FolderBrowserDialog())
        {
            dlg.Description = "Choose a folder for PC Sweeper";
            // Opens the dialog at the current folder only when that folder already exists.
            if (Directory.Exists(_txtFolder.Text.Trim())) dlg.SelectedPath = _txtFolder.Text.Trim();
            // Appends a fixed subfolder to the chosen parent, and setting Text fires detection for
            // the new path.
            if (dlg.ShowDialog() == DialogResult.OK)
                _txtFolder.Text = Path.Combine(dlg.SelectedPath, "PC Sweeper");
        }
    }

    private void RefreshDetection()
    {
        bool alreadyInstalled = false;
        // Any exception while building or checking the path counts as not installed.
        try { alreadyInstalled = File.Exists(TargetExePath()); } catch { }

        // Only reset the option checkboxes on a transition, so the user's own choices survive
        // instead of being clobbered every refresh.
        if (_installDetected != alreadyInstalled)
        {
            _installDetected = alreadyInstalled;
            if (alreadyInstalled)
            {
                // On switching to installed, the boxes mirror the shortcuts that exist now, so
                // Reinstall keeps the current set unless the user changes it.
                _chkDesktop.Checked = File.Exists(ShortcutHelper.DesktopShortcutPath());
                _chkStartup.Checked = File.Exists(ShortcutHelper.StartupShortcutPath());
            }
            else
            {
                _chkDesktop.Checked = true;
                _chkStartup.Checked = false;
            }
        }
        if (alreadyInstalled)
        {
            // Compare this installer's packaged build number to the installed EXE's last-write time, so an older
            // installer can never be mistaken for an update over a newer app already in place.
            long installedBuild = 0;
            // The installed EXE's UTC write time is formatted like the build number, so both are
            // twelve-digit values whose numeric order matches time order. Install stamps that time
            // with the build time, so an unchanged install compares equal.
            try { long.TryParse(File.GetLastWriteTimeUtc(TargetExePath()).ToString("yyyyMMddHHmm"), out installedBuild); }
            catch { }
            long payloadBuild = SetupPayload.GetPayloadBuildNumber();
            // Update is shown only when both values are known and the packaged build is strictly
            // newer; equal, older or unknown values show Reinstall. For example, a packaged value
            // one minute later than the EXE's stamp shows Update.
            if (payloadBuild > 0 && installedBuild > 0 && payloadBuild > installedBuild)
            {
                _lblStatus.Text = "An older version of PC Sweeper is installed in this folder. Click Update to install the newer version, or Uninstall to remove it.";
                _btnInstall.Text = "Update";
            }
            else
            {
                _lblStatus.Text = "PC Sweeper is already installed in this folder. Click Reinstall to repair it, or Uninstall to remove it.";
                _btnInstall.Text = "Reinstall";
            }
            _btnUninstall.Visible = true;
            _chkKeepSettings.Visible = true;
        }
        else
        {
            _lblStatus.Text = "";
            _btnInstall.Text = "Install";
            _btnUninstall.Visible = false;
            _chkKeepSettings.Visible = false;
        }
    }

    private void OnInstall(object sender, EventArgs e)
    {
        string folder = _txtFolder.Text.Trim();
        // Only an all-blank folder is rejected here; other invalid paths fail later and reach the
        // error dialog.
        if (folder == "")
        {
            MessageBox.Show("Please choose an install folder.", "PC Sweeper Setup", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return;
        }

        // A running copy holds a lock on PCSweeper.exe - close it up front.
        Cursor = Cursors.WaitCursor;
        bool closed = RunningApp.CloseIfRunning();
        Cursor = Cursors.Default;
        if (!closed) { RunningApp.ShowCouldNotClose(); return; }

        try
        {
            if (!Directory.Exists(folder)) Directory.CreateDirectory(folder);

            string target = TargetExePath();

            // Extract the app, retrying for up to ~3s in case something else still holds the file open.
            int attempt = 1;
            // At most ten attempts. After each of attempts one to nine, an IOException or
            // UnauthorizedAccessException is swallowed and the loop sleeps 300 ms. A failure on
            // attempt ten, or any other exception type, propagates to the outer catch.
            while (true)
            {
                try { SetupPayload.ExtractAppExe(target); break; }
                catch (Exception ex) when (attempt < 10 && (ex is IOException || ex is UnauthorizedAccessException))
                {
                    Thread.Sleep(300);
                }
                attempt++;
            }
            // Stamp the extracted EXE with the exact build time, overriding the file-copy timestamp (see SetupPayload).
            try
            {
                // If stamping fails, the EXE keeps the time it was written, and RefreshDetection
                // later reads that time as its build.
                DateTime? buildTime = SetupPayload.GetPayloadBuildDateTimeUtc();
                if (buildTime.HasValue)
                    File.SetLastWriteTimeUtc(target, buildTime.Value);
            }
            catch { }
            // The readme is optional: failing to write it does not stop the install.
            try { SetupPayload.ExtractReadme(Path.Combine(folder, "READMEFIRST.txt")); }
            catch { }

            // Create (or leave out) shortcuts per the chosen options.
            if (_chkDesktop.Checked)
                ShortcutHelper.CreateShortcut(ShortcutHelper.DesktopShortcutPath(), target);
            else
                ShortcutHelper.RemoveShortcut(ShortcutHelper.DesktopShortcutPath());

            // Unchecked options delete any existing shortcut, so a reinstall brings the shortcuts
            // in line with the checkboxes. A shortcut failure throws to the error handler after
            // the files are already in place.
            if (_chkStartup.Checked)
                ShortcutHelper.CreateShortcut(ShortcutHelper.StartupShortcutPath(), target);
            else
                ShortcutHelper.RemoveShortcut(ShortcutHelper.StartupShortcutPath());

            MessageBox.Show("PC Sweeper has been installed to:" + Environment.NewLine + folder,
                "PC Sweeper Setup", MessageBoxButtons.OK, MessageBoxIcon.Information);

            if (_chkLaunch.Checked)
                Process.Start(new ProcessStartInfo { FileName = target, UseShellExecute = true });
            Close();
        }
        catch (Exception ex)
        {
            // The form stays open, so the user can change the folder and retry.
            ErrorDialog.Display("PC Sweeper Setup", "Setup could not finish:" + Environment.NewLine + ex.Message,
                "Install folder: " + folder + Environment.NewLine + ex.ToString(), true);
        }
    }

    private void OnUninstall(object sender, EventArgs e)
    {
        string folder = _txtFolder.Text.Trim();
        // Running state is checked only to word the prompt; closing happens after confirmation.
        DialogResult confirm = MessageBox.Show(
            "Remove PC Sweeper from:" + Environment.NewLine + folder + Environment.NewLine + Environment.NewLine +
            "Only PC Sweeper's own files and shortcuts are removed." +
            (RunningApp.IsRunning() ? " PC Sweeper is running and will be closed." : "") + " Continue?",
            "PC Sweeper Setup", MessageBoxButtons.YesNo, MessageBoxIcon.Warning);
        if (confirm != DialogResult.Yes) return;

        Cursor = Cursors.WaitCursor;
        bool closed = RunningApp.CloseIfRunning();
        Cursor = Cursors.Default;
        if (!closed) { RunningApp.ShowCouldNotClose(); return; }

        try
        {
            string iniPath = Path.Combine(folder, "PCSweeper.ini");
            // Read once so the same choice drives both the file removal and the final message.
            bool keepSettings = _chkKeepSettings.Checked;

            UninstallHelper.RemoveInstalledFiles(folder, keepSettings);
            // The shortcut paths do not depend on the folder, so they are removed even when the
            // folder is already gone.
            ShortcutHelper.RemoveShortcut(ShortcutHelper.DesktopShortcutPath());
            ShortcutHelper.RemoveShortcut(ShortcutHelper.StartupShortcutPath());

            // The settings note appears only if the ini really survived.
            MessageBox.Show("PC Sweeper has been uninstalled." +
                (keepSettings && File.Exists(iniPath) ? Environment.NewLine + "Your settings file was kept at:" + Environment.NewLine + iniPath : ""),
                "PC Sweeper Setup", MessageBoxButtons.OK, MessageBoxIcon.Information);
            Close();
        }
        catch (Exception ex)
        {
            // Reached after some files may already be deleted; the shortcuts then stay, because
            // their removal comes after the file deletion.
            ErrorDialog.Display("PC Sweeper Setup", "Could not finish uninstalling:" + Environment.NewLine + ex.Message,
                "Folder: " + folder + Environment.NewLine + ex.ToString(), true);
        }
    }
}
