// Stand-in for TraceConfiguration.exe, the licence tool the program starts and waits for. The
// real tool is not part of this repository; this one changes nothing and exits at once.
internal static class Program
{
    private static int Main()
    {
        return 0;
    }
}
