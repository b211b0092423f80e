/// <summary>
/// Exception whose message is always "Invalid console command".
/// </summary>
public sealed class ConsoleCommand : AppException
{
    public ConsoleCommand() : base("Invalid console command")
    {
    }
}
