// Stand-in for the external tool that the program's Help menu starts. The real tool is not part
// of this repository; this one starts, says what it was given, and ends.
internal static class Program
{
    private static int Main(string[] args)
    {
        System.Console.WriteLine("InformationEditor stand-in: " + string.Join(" ", args));
        return 0;
    }
}
