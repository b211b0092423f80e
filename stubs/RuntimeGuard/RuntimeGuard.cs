// Stand-in for the licence runtime (RuntimeGuard) that the program's start checks. The real
// runtime is not part of this repository. This stand-in always refuses: tracing is never enabled
// and no log-expiration (trial) days are granted, so the program's start ends at its gate.
using System.Reflection;

public static class RuntimeGuard
{
    public static void BeginApplicationLog(string message)
    {
    }

    public static void ChangeGlobalTraceVariable(ref bool value)
    {
    }

    public static bool IsTracingEnabled()
    {
        return false;
    }

    public static void LogApplicationEvent(string message)
    {
    }

    public static bool ExportLogQueriesFile()
    {
        return false;
    }

    public static int LogFileExpirationInDays()
    {
        return 0;
    }

    public static string GetExecutablePath()
    {
        Assembly entry = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
        return entry.Location;
    }
}
