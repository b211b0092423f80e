/*
 * Entry point that picks console mode, window mode, or no run at all, based on RuntimeGuard's
 * tracing state. When tracing is off at start, ChangeTracePrompt records a log-expiration message
 * and runs TraceConfiguration.exe, waiting for it to exit; Launch_procMonitor then checks tracing
 * again. The static fields carry that outcome. If either flag is set, arguments lead to
 * RunProgramCli (option parsing, then SqlDocBuilder.Generate) and no arguments lead to MainForm.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using NDesk.Options;
using ErrorLibrary;

internal static class Program2
{
    private static bool APPLICATION_Silent = false;
    private static bool APPLICATION_FileArgumentFound = false;
    /// <summary>
    /// Stays "_Documentation" unless ChangeTracePrompt replaces it with the expiration message.
    /// Either value is passed to the MainForm constructor.
    /// </summary>
    private static string APPLICATION_FileArgument = "_Documentation";

    /// <summary>
    /// A Windows process gets no console by default, so one is attached before Console output is
    /// used.
    /// </summary>
    [DllImport(dllName: "kernel32.dll")]
    private static extern bool AllocConsole();

    [STAThread]
    internal static void Main(string[] args)
    {
        RuntimeGuard.BeginApplicationLog("IrisUtilities Application Starting");

        // Exceptions from the trace call are swallowed so that startup continues.
        try
        {
            bool noLogging = false;
            RuntimeGuard.ChangeGlobalTraceVariable(ref noLogging);
        }
        catch { }

        // Silent mirrors the tracing state at this point. When tracing is off,
        // ChangeTracePrompt(true) runs the configuration tool and blocks until it exits.
        APPLICATION_Silent = RuntimeGuard.IsTracingEnabled();
        ChangeTracePrompt(!APPLICATION_Silent);

        // Checks tracing again after the tool. If it is now on, Silent becomes true; the
        // ChangeTracePrompt(false) call inside does nothing.
        if (!APPLICATION_Silent)
        {
            Launch_procMonitor();
        }

        if (APPLICATION_Silent)
        {
            RuntimeGuard.LogApplicationEvent("IrisUtilities Application Starting...");
        }

        // Example: tracing off at start, expiration 0, and still off after the tool leaves both
        // flags false, so Main returns without any window or console.
        if (APPLICATION_Silent || APPLICATION_FileArgumentFound) //...then cli or gui
        {
            if (args.Length > 0)
            {
                AllocConsole();
                RunProgramCli(args);
            }
            else
            {
                try
                {
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);

                    // Exceptions from the message loop go to ErrorLogger.LogAndSendFile, and then
                    // Main returns.
                    Application.Run(new MainForm(APPLICATION_FileArgument));
                }
                catch (Exception ex)
                {
                    ErrorLogger.LogAndSendFile(ex);
                }
            }
        }
    }

    /// <summary>
    /// Does work only when value is true. expiration stays 0 if either RuntimeGuard call throws.
    /// With 7 days, FileArgumentFound becomes true and the argument becomes "Log files will be
    /// deleted in 7 days."
    /// </summary>
    private static void ChangeTracePrompt(bool value)
    {
        if (value)
        {
            var expiration = 0;
            try
            {
                RuntimeGuard.ExportLogQueriesFile();
                expiration = RuntimeGuard.LogFileExpirationInDays();
            }
            catch
            {
            }

            if (expiration == 0)
            {
                APPLICATION_FileArgumentFound = false;
            }
            else
            {
                APPLICATION_FileArgumentFound = true;
                APPLICATION_FileArgument = $"Log files will be deleted in {expiration} days.";
            }

            // The tool is expected next to the executable. Exceptions from Start or WaitForExit
            // are not caught here.
            var traceProcess = new Process();
            traceProcess.StartInfo.FileName = Path.Combine(
                Path.GetDirectoryName(Application.ExecutablePath), "TraceConfiguration.exe");
            traceProcess.EnableRaisingEvents = true;
            traceProcess.Start();
            traceProcess.WaitForExit();
        }
    }

    /// <summary>
    /// Detaches itself from the process before checking tracing again, so it runs at most once per
    /// process.
    /// </summary>
    private static void TraceProcess_Exited(object sender, EventArgs e)
    {
        ((Process)sender).Exited -= new EventHandler(TraceProcess_Exited);
        Launch_procMonitor();
    }

    private static void Launch_procMonitor()
    {
        if (RuntimeGuard.IsTracingEnabled())
        {
            APPLICATION_Silent = true;
            ChangeTracePrompt(false);
        }
    }

    /// <summary>
    /// NDesk.Options returns unrecognised arguments instead of throwing, so they are ignored. For
    /// example, "--output-path=Help --doc-type=DOCX" sets only those two values and passes empty
    /// strings for the rest.
    /// </summary>
    private static void RunProgramCli(string[] args)
    {
        string _FILESEARCH_sqlprj = string.Empty;
        string _FILESEARCH_outpath = string.Empty;
        string _FILESEARCH_extproppath = string.Empty;
        string _FILESEARCH_columnpath = string.Empty;
        string _FILESEARCH_prefspath = string.Empty;

        string _TOOL_xmltemplatemaker = string.Empty;
        string _TOOL_xmltemplateupdater = string.Empty;

        string authMode = string.Empty;
        string user = string.Empty;
        string password = string.Empty;
        string documentType = string.Empty;
        string packageName = string.Empty;

        bool showMessage = false;

        SetupCli();

        _FILESEARCH_sqlprj = string.Empty;
        _FILESEARCH_outpath = string.Empty;
        _FILESEARCH_extproppath = string.Empty;
        _FILESEARCH_columnpath = string.Empty;
        _FILESEARCH_prefspath = string.Empty;
        _TOOL_xmltemplatemaker = string.Empty;
        _TOOL_xmltemplateupdater = string.Empty;
        showMessage = false;

        // Each "name=" option needs a value. Options that are not given stay as empty strings and
        // are passed to Generate as they are; the file-search and tool options are read but not
        // passed on.
        var options = new OptionSet() 
            {
                { "input-project=", (string v) => _FILESEARCH_sqlprj = v },
                { "output-path=", (string v) => _FILESEARCH_outpath = v },
                { "ext-properties=", (string v) => _FILESEARCH_extproppath = v },
                { "column-prop-data-types=", (string v) => _FILESEARCH_columnpath = v },
                { "export-pref=", (string v) => _FILESEARCH_prefspath = v },
                { "tools-main-template=", (string v) => _TOOL_xmltemplatemaker = v },
                { "tools-update-template=", (string v) => _TOOL_xmltemplateupdater = v },
                { "auth-mode=", (string v) => authMode = v },
                { "user=", (string v) => user = v },
                { "password=", (string v) => password = v },
                { "doc-type=", (string v) => documentType = v },
                { "package-name=", (string v) => packageName = v },
                { "h|help", string.Empty, (string v) => showMessage = v != null }
            };

        try
        {
            options.Parse(args);
            // Help takes precedence over everything: it prints the usage and returns without
            // calling Generate, even if other options were given.
            if (showMessage)
            {
                ShowHelp(options);
                return;
            }
            // The argument order here is project, auth mode, user, password, doc type, output
            // path, package name, which differs from the order the options are declared in.
            SqlDocBuilder.Generate(_FILESEARCH_sqlprj, authMode, user, password, documentType,
                _FILESEARCH_outpath, packageName);
        }
        catch (OptionException e)
        {
            // Only OptionException is caught and printed, for example when an option is given
            // without its required value. Exceptions from Generate propagate.
            Console.Write("IRIS: ");
            Console.WriteLine(e.Message);
            Console.WriteLine("Try `Iris --help' for more information.");
        }
    }

    /// <summary>
    /// The buffer sizes are set before the window sizes because the window may not be larger than
    /// the buffer. Sizes beyond what the screen allows throw, and that is not caught here.
    /// </summary>
    private static void SetupCli()
    {
        Console.BufferHeight = 300;
        Console.BufferWidth = 133;
        Console.WindowHeight = 43;
        Console.WindowWidth = 133;
        Console.ForegroundColor = ConsoleColor.White;
    }

    /// <summary>
    /// Prints a usage line, then the OptionSet's generated option list, then a fixed block of
    /// example lines.
    /// </summary>
    private static void ShowHelp(OptionSet p)
    {
        Console.WriteLine("SQLDOC (Iris.Intellisense) [ -input-project= -output-path= -ext-properties= -column-prop-data-types= -export-pref= -help ]");
        p.WriteOptionDescriptions(Console.Out);
        Console.WriteLine("                          ┌──────────────────┐");
        Console.WriteLine("                          │ Examples of use: │");
        Console.WriteLine("┌─────────────────────────┘                  └───────────────────┐");
        Console.WriteLine("│iris /prf=export.xml /f=documentation.sqlproj /o=Help /format=DOCX       │");
        Console.WriteLine("│iris /f=documentation.sqlproj /e=extended.xml /o=Help /format=CHM /s     │");
        Console.WriteLine("│iris /p=export.xml /o=Help /format=DOCX /e=extended.xml /s               │");
        Console.WriteLine("└────────────────────────────────────────────────────────────────────────┘");
        Console.WriteLine(string.Empty);
    }
}
