/*
 * ReadVersion ignores its flag and returns RuntimeGuard.GetExecutablePath's result. If that call
 * throws any exception, it returns the fixed text "No UAC Prompted." instead.
 */
using System;
using System.Runtime;
using System.Security;
using System.Windows.Forms;

public sealed class VersionReader
{
    public VersionReader()
    {
    }

    public static string ReadVersion(bool forApplication)
    {
        try
        {
            string executablePath;
            executablePath = RuntimeGuard.GetExecutablePath();
            return executablePath;
        }
        catch (Exception)
        {
            return "No UAC Prompted.";
        }
    }
}
